Imports System
Imports System.Windows
Imports System.Windows.Media

Public Class LogicalTreeHelpers
    ''' <summary>
    ''' Writes to the console each node from the given one up to the logical root, with whether it
    ''' sits in a Window. node must not be Nothing, because its type name is read before the loop.
    ''' </summary>
    Public Shared Sub TraceLogicalTree(ByVal node As DependencyObject)
        Dim result As String
        Dim parent As DependencyObject

        Console.WriteLine("========= LOGICAL TREE FOR " + node.GetType().Name + " ============")
        While Not IsNothing(node)
            parent = LogicalTreeHelper.GetParent(node)
            result = node.GetType().Name + " has "
            If IsNothing(Window.GetWindow(node)) Then
                result += "no "
            End If
            result += "window."
            Console.WriteLine(result)

            ' appears other algorithms are based on a tree composed
            ' purely of FrameworkElement to FrameworkElement parentage
            ' so where there are FrameworkElement relationships that
            ' do not correspond to logical tree connections, the combination
            ' of the logical tree walk and the visual tree walk would be
            ' needed to resolve a logical parent. So here while walking
            ' the logical tree (within a Window), we are checking whether
            ' each node has a connection using the visual tree.
            If IsNothing(parent) Then
                Dim visualParent As DependencyObject = VisualTreeHelper.GetParent(node)
                If Not IsNothing(visualParent) Then
                    Console.WriteLine(node.GetType().Name + " has visual Parent: " + visualParent.GetType().Name)
                End If
            End If
            ' The walk ends at the first node without a logical parent. A visual parent is only
            ' reported, not followed.
            node = parent
        End While

    End Sub
End Class
