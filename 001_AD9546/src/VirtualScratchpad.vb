''' <summary>
''' Holds an ordered list of integer arrays, each entry read back by its position. The constructor
''' and PopulateDefaults both start by clearing the list, so PopulateDefaults replaces any earlier
''' contents rather than appending to them, then adds a fixed sequence of entries, most with three
''' values and a few with one. EntryAdd appends any array, while EntryInsert gathers its trailing
''' integers into one new array placed at the given index, shifting later entries back. EntryGet
''' returns the stored array untyped, as Object, and Length gives the count; indexes outside 0 to
''' Length - 1 make the ArrayList throw.
''' </summary>
Public Class VirtualScratchpad
    Private entries As ArrayList

    Sub New()
        entries = New ArrayList
        Clear()
    End Sub

    Public Sub PopulateDefaults()
        Clear()

        EntryAdd(New Integer() {3, &H20, 0})
        EntryAdd(New Integer() {26, 0, 1})
        EntryAdd(New Integer() {9, 0, 2})
        EntryAdd(New Integer() {&H80})
        EntryAdd(New Integer() {&H91})
        EntryAdd(New Integer() {28, 128, 2})
        EntryAdd(New Integer() {7, 0, 3})
        EntryAdd(New Integer() {20, 0, 4})
        EntryAdd(New Integer() {20, &H20, 4})
        EntryAdd(New Integer() {20, &H40, 4})
        EntryAdd(New Integer() {20, &H60, 4})
        EntryAdd(New Integer() {17, 0, 8})
        EntryAdd(New Integer() {17, &H20, 8})
        EntryAdd(New Integer() {17, &H40, 8})
        EntryAdd(New Integer() {17, &H60, 8})
        EntryAdd(New Integer() {17, &H80, 8})
        EntryAdd(New Integer() {17, &HA0, 8})
        EntryAdd(New Integer() {17, &HC0, 8})
        EntryAdd(New Integer() {17, &HE0, 8})
        EntryAdd(New Integer() {23, 0, 12})
        EntryAdd(New Integer() {43, 0, 16})
        EntryAdd(New Integer() {3, &H80, 16})
        EntryAdd(New Integer() {28, &HC0, 16})

        EntryAdd(New Integer() {&H35, 0, 17})
        EntryAdd(New Integer() {&H17, 0, 18})
        EntryAdd(New Integer() {&H17, &H20, 18})
        EntryAdd(New Integer() {&H17, &H40, 18})
        EntryAdd(New Integer() {&H17, &H60, 18})
        EntryAdd(New Integer() {&H17, &H80, 18})
        EntryAdd(New Integer() {&H17, &HA0, 18})

        EntryAdd(New Integer() {43, 0, 20})
        EntryAdd(New Integer() {3, &H80, 20})
        EntryAdd(New Integer() {28, &HC0, 20})
        EntryAdd(New Integer() {&H23, 0, 21})
        EntryAdd(New Integer() {&H17, 0, 22})
        EntryAdd(New Integer() {&H17, &H20, 22})
        EntryAdd(New Integer() {&H17, &H40, 22})
        EntryAdd(New Integer() {&H17, &H60, 22})
        EntryAdd(New Integer() {&H17, &H80, 22})
        EntryAdd(New Integer() {&H17, &HA0, 22})

        EntryAdd(New Integer() {&H14, &H0, 32})
        EntryAdd(New Integer() {&H7, &H0, 33})
        EntryAdd(New Integer() {&H6, &H0, 34})
        EntryAdd(New Integer() {&H1E, &H0, 40})
        EntryAdd(New Integer() {&H1E, &H40, 40})
        EntryAdd(New Integer() {&H6, &H0, 41})
        EntryAdd(New Integer() {&H17, &H0, 42})

        EntryAdd(New Integer() {&H80})
        EntryAdd(New Integer() {&H92})
        EntryAdd(New Integer() {&HFF})

    End Sub

    Public Sub Clear()
        entries.Clear()
    End Sub

    Public Sub EntryAdd(entry As Array)
        entries.Add(entry)
    End Sub

    Public Sub EntryInsert(index As UInteger, ParamArray entry() As Integer)
        entries.Insert(index, entry)
    End Sub

    Public Sub EntryRemove(index As UInteger)
        entries.RemoveAt(index)
    End Sub

    Public Function EntryGet(index As UInteger)
        Return entries(index)
    End Function

    Public Function Length() As UInteger
        Return entries.Count()
    End Function
End Class
