Imports System.Windows
Imports System.Windows.Media


Public Class VisualTreeHelpers

    ''' <summary>
    ''' Returns the nearest visual ancestor of type T, never the start object itself, or Nothing
    ''' once the root is passed.
    ''' </summary>
    Public Shared Function FindAncestor(Of T As DependencyObject)( _
  ByVal DependencyObj As DependencyObject) As T
        Dim parent As DependencyObject = _
            VisualTreeHelper.GetParent(DependencyObj)

        If parent Is Nothing Then
            Return Nothing
        End If

        Dim Typedparent As T = TryCast(parent, T)
        If Typedparent IsNot Nothing Then
            Return Typedparent
        Else
            Return FindAncestor(Of T)(parent)
        End If
    End Function

    ''' <summary>
    ''' Depth-first in child order, and the start object is never tested. The whole subtree of an
    ''' earlier child is searched before a later sibling, so a deep match under child 0 wins over a
    ''' direct match at child 1. Returns Nothing when no T exists.
    ''' </summary>
    Public Shared Function FindDecendant(Of T As DependencyObject)( _
  ByVal DependencyObj As DependencyObject) As T
        Dim found As T = Nothing
        If DependencyObj Is Nothing Then
            Return Nothing
        End If

        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(DependencyObj) - 1
            Dim child As DependencyObject = _
                VisualTreeHelper.GetChild(DependencyObj, i)

            'If the child is not of the request child type child
            If Not TypeOf child Is T Then
                'recursively drill down the tree
                found = FindDecendant(Of T)(child)

                'If the child is found, break so we do not overwrite the found member variable
                If found IsNot Nothing Then
                    Exit For
                End If
            Else
                'child element found.
                found = TryCast(child, T)
                Exit For
            End If
        Next
        Return found
    End Function

    ''' <summary>
    ''' With Name empty or Nothing, this behaves like the overload above. Otherwise a T must also
    ''' carry that Name, and a T with another name is searched beneath as well.
    ''' </summary>
    Public Shared Function FindDecendant(Of T As DependencyObject)( _
    ByVal DependencyObj As DependencyObject, ByVal Name As String) As T
        Dim found As T = Nothing
        If DependencyObj Is Nothing Then
            Return Nothing
        End If

        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(DependencyObj) - 1
            Dim child As DependencyObject = _
                VisualTreeHelper.GetChild(DependencyObj, i)

            'If the child is not of the request child type child
            If Not TypeOf child Is T Then
                'recursively drill down the tree
                found = FindDecendant(Of T)(child, Name)

                'If the child is found, break so we do not overwrite the found member variable
                If found IsNot Nothing Then
                    Exit For
                End If
            Else
                If Not String.IsNullOrEmpty(Name) Then
                    Dim frameworkElement As FrameworkElement = TryCast(child, FrameworkElement)
                    ' A T that is not a FrameworkElement has no Name to compare, so only its
                    ' subtree is searched.
                    If frameworkElement IsNot Nothing AndAlso frameworkElement.Name = Name Then
                        found = TryCast(child, T)
                        Exit For
                    Else
                        ' Not found, try recursive search.
                        found = FindDecendant(Of T)(child, Name)
                        If found IsNot Nothing Then
                            Exit For
                        End If
                    End If
                Else
                    'child element found.
                    found = TryCast(child, T)
                    Exit For
                End If
            End If
        Next
        Return found
    End Function
End Class
