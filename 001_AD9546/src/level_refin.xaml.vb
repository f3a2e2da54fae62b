''' <summary>
''' Links the input blocks after RenderView builds the component tree. Each of refa, refb, refc and
''' refd has its channel_divider tied to three of its own generic nets and to one mux input, in
''' order 0 to 3. The first connector of each block is then collected as this level's linked
''' connectors.
''' </summary>
Class level_refin
    Inherits baseLevel

    Public Sub New()
        InitializeComponent()
        ' initialize wpf component tree for mgmt access
        RenderView()

        Me.refa.channel_divider._linkedgnets = New List(Of net_generic)({net_refa0, net_refa1, net_refa2})
        Me.refa.channel_divider._linkedcnets = New List(Of net_connector)({Me.mux.net_io(0)})

        Me.refb.channel_divider._linkedgnets = New List(Of net_generic)({net_refb0, net_refb1, net_refb2})
        Me.refb.channel_divider._linkedcnets = New List(Of net_connector)({Me.mux.net_io(1)})

        Me.refc.channel_divider._linkedgnets = New List(Of net_generic)({net_refc0, net_refc1, net_refc2})
        Me.refc.channel_divider._linkedcnets = New List(Of net_connector)({Me.mux.net_io(2)})

        Me.refd.channel_divider._linkedgnets = New List(Of net_generic)({net_refd0, net_refd1, net_refd2})
        Me.refd.channel_divider._linkedcnets = New List(Of net_connector)({Me.mux.net_io(3)})
        Me._linkedcnets = New List(Of Object)({Me.refa.net_io(0), Me.refb.net_io(0), Me.refc.net_io(0), Me.refd.net_io(0)})

    End Sub

End Class
