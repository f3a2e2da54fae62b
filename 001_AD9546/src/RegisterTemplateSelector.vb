' Picks the data template for a register item. An item that is not a register gets ErrorTemplate,
' and a register below the device's engineering key address always gets DefaultTemplate. A
' register at or above that address gets DefaultTemplate only in engineering mode and
' ReservedTemplate otherwise.
Imports DortaTor.Common
Imports System.Windows
Imports System.Windows.Controls

Public Class RegisterTemplateSelector
    Inherits DataTemplateSelector

    Public Property DefaultTemplate As DataTemplate
    Public Property ReservedTemplate As DataTemplate
    Public Property ErrorTemplate As DataTemplate

    Public Overrides Function SelectTemplate(ByVal item As Object, ByVal container As DependencyObject) As DataTemplate
        Dim reg As IRegister = TryCast(item, IRegister)
        If IsNothing(reg) Then Return ErrorTemplate

        If reg.Address < DevCommWrapper.ClockEval.ClockDevice.EngKeyAddress Then
            Return DefaultTemplate
        ElseIf DevCommWrapper.ClockEval.isAppInEngMode Then
            ' In Engineering Mode
            Return DefaultTemplate
        Else
            ' In User Mode
            Return ReservedTemplate
        End If
    End Function
End Class
