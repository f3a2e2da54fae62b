''' <summary>
''' Builds the D reference channel view and names the register bitfields that its receiver, negative
''' pin and divider control. It labels the pins 56 and 57, and fills each block's linked net lists
''' after the view is rendered.
''' </summary>
Public Class level_channeld
    Inherits baseLevel

    Sub New()

        Me.InitializeComponent()
        Call RenderView()


        recv._powerbf = {"ref_tdc_D_pd"}
        recv._linkedcnets = New List(Of Object)({negpin.net_io(0), pinp.net_io(0), receiver.net_io(0), channel_divider.net_io(0)})

        pinn._powerbf = {"refD_user_logic_fmt"}
        negpin._linkedcnets = New List(Of Object)({pinn.net_io(0), channel_divider.net_io(0)})

        pinn._linkedgnets = New List(Of net_generic)({netn})

        pinn._pinLabel = "56"
        pinp._pinLabel = "57"

        receiver._linkedgnets = New List(Of net_generic)({netp, net})


        ' This appends to the list just assigned on receiver, so its earlier entries stay first.
        For Each c In {channel_divider.net_io(0), pinp.net_io(0), pinn.net_io(0)}
            receiver._linkedcnets.Add(c)
        Next

        channel_divider._dividebfs = {"refD_user_R", "refD_user_div2"}

    End Sub


End Class
