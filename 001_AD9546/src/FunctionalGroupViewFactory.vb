Imports System.Windows.Markup
Imports DortaTor.Memory.Wpf.Generators.Content
Imports DortaTor.Memory.Wpf.ViewModels

Namespace Components
    ''' <summary>
    ''' Makes the view of a functional group (the content of a FunctionalDialog): the user control that
    ''' DortaTor.Memory.Wpf's XAML generator writes for the group, loaded with XamlReader.
    ''' </summary>
    Public Class FunctionalGroupViewFactory
        Implements Clock.Components.IViewFactory

        Public Function CreateView(ByVal dataContext As Object) As Object Implements Clock.Components.IViewFactory.CreateView
            Dim generator As New XamlUserControlGenerator(DirectCast(dataContext, FunctionalGroupViewModel))
            Return XamlReader.Parse(generator.GenerateElement().ToString())
        End Function
    End Class
End Namespace
