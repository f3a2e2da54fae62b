' Shows a reference source's summary by binding the text and visibility of named elements to a
' RefCommonManager passed to SetManager. SetManager must run after construction, because it uses
' elements created by InitializeComponent and a converter held in this control's Resources.
' Demodulator bindings are added only when the manager reports HasDemod.
Imports System.ComponentModel

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Public Class SummaryRefSource
    Inherits SummaryBase

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Sub SetManager(ByRef mgmt As RefCommonManager)
        Manager = mgmt

        'Add bindings
        Dim bind_freq As New Binding("FrequencyDisplay")
        bind_freq.Source = Manager
        freq_in.SetBinding(TextBlock.TextProperty, bind_freq)

        Dim bind_div As New Binding("DivideDisplay")
        bind_div.Source = Manager
        divide.SetBinding(TextBlock.TextProperty, bind_div)
        ' this binding controls the enable
        Dim bind_visibility As New Binding("Enabled")
        bind_visibility.Source = Manager
        ' The converter is fetched by key from this control's own Resources, so that key must be
        ' defined there.
        bind_visibility.Converter = Resources("EnableToCollapsedConverter")
        Carrier.SetBinding(UIElement.VisibilityProperty, bind_visibility)

        If Manager.HasDemod Then
            Dim bind_demod_freq As New Binding("FrequencyDisplay")
            bind_demod_freq.Source = Manager.Demod
            demod_freq_in.SetBinding(TextBlock.TextProperty, bind_demod_freq)
            Dim bind_demod_enable As New Binding("Enabled")
            bind_demod_enable.Source = Manager.Demod
            bind_demod_enable.Converter = Resources("EnableToCollapsedConverter")
            ' One binding object drives both the demodulator frequency and its label, so the two
            ' always share the same visibility derived from Demod.Enabled.
            demod_freq_in.SetBinding(UIElement.VisibilityProperty, bind_demod_enable)
            DemodLabel.SetBinding(UIElement.VisibilityProperty, bind_demod_enable)
        End If
    End Sub

    Public Property SourceName() As String
        Set(ByVal value As String)
            _SourceName = value
            ' Raising the change notification lets any binding on SourceName pick up the new text.
            NotifyPropertyChanged("SourceName")
        End Set
        Get
            Return _SourceName
        End Get
    End Property

    Private Manager As RefCommonManager
    Private _SourceName As String = "Unnamed Source"


End Class
