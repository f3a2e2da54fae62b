' Describes a receiver node that holds four bit fields. Each field is created with an internal
' name and a JSON name, kept as a public member, and added to the inherited bit-field collection
' under its JSON name; SyncExists runs only after all four are registered.
Imports System
Imports DortaTor.Memory


Public Class refs_receiverContainer
    Inherits hierarchyContainer

    Public differential_mode As BitFieldContainer
	Public mode As BitFieldContainer
	Public single_ended_mode_div1 As BitFieldContainer
	Public ref_tdc_a_pd As BitFieldContainer

    Public Sub New(ByVal name As String, ByVal jsonName As String, ByVal index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, False)

        'Instantiate bitfields 
		differential_mode = New BitFieldContainer("differential_mode", "DifferentialMode", Me)
        Me._BitFields.Add(differential_mode.JsonName, differential_mode)
        mode = New BitFieldContainer("mode", "Mode", Me)
        Me._BitFields.Add(mode.JsonName, mode)
        ' The member name and the registered names differ here, and for ref_tdc_a_pd below, which
        ' registers as pd/Pd. Lookups through the collection must use SingleEndedMode and Pd.
        single_ended_mode_div1 = New BitFieldContainer("single_ended_mode", "SingleEndedMode", Me)
        Me._BitFields.Add(single_ended_mode_div1.JsonName, single_ended_mode_div1)
        ref_tdc_a_pd = New BitFieldContainer("pd", "Pd", Me)
        Me._BitFields.Add(ref_tdc_a_pd.JsonName, ref_tdc_a_pd)

        'Check for child/parent links
        Me.SyncExists()
    End Sub

End Class
