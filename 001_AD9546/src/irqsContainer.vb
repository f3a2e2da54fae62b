' Groups three child levels (mask, clear and read) under one parent node. Each is registered in
' the inherited level collection under its JSON name, and existence links are synchronized once
' all three are in place.
Imports System

Public Class irqsContainer
    Inherits hierarchyContainer

    Public mask As irqs_maskContainer
    Public clear As irqs_clearContainer
    Public read As irqs_readContainer

    Public Sub New(ByVal name As String, ByVal jsonName As String, ByVal index As String, ByRef parent As hierarchyContainer)
        MyBase.New(name, jsonName, index, parent, False)

        'Create the level objects
        mask = New irqs_maskContainer("mask", "Mask", "", Me)
        Me._Levels.Add(mask.JsonName, mask)
        clear = New irqs_clearContainer("clear", "Clear", "", Me)
        Me._Levels.Add(clear.JsonName, clear)
        read = New irqs_readContainer("read", "Read", "", Me)
        Me._Levels.Add(read.JsonName, read)

        Me.SyncExists()
    End Sub

End Class
