' Constructor that builds the channel B view and wires it like channel A. It uses B bit-field
' names and pin labels 71 and 70, and negpin is also linked to the divider's connector.
Partial Public Class level_channelb

    Sub New()
        InitializeComponent()
        RenderView()

        'do a little custom specifics

        recv._powerbf = {"ref_tdc_B_pd"}
        recv._linkedcnets = New List(Of Object)() From {negpin.net_io(0), pinp.net_io(0), receiver.net_io(0), channel_divider.net_io(0)}

        pinn._powerbf = {"refB_user_logic_fmt"}
        negpin._linkedcnets = New List(Of Object)() From {pinn.net_io(0), channel_divider.net_io(0)}
        pinn._linkedgnets = New List(Of net_generic)() From {netn}


        pinn._pinLabel = "71"
        pinp._pinLabel = "70"

        receiver._linkedgnets = New List(Of net_generic)() From {netp, net}
        ' These three connectors are appended to the receiver's existing list rather than
        ' replacing it.
        For Each tc As net_connector In {channel_divider.net_io(0), pinp.net_io(0), pinn.net_io(0)}
            receiver._linkedcnets.Add(tc)
        Next

        channel_divider._dividebfs = {"refB_user_R", "refB_user_div2"}

    End Sub

End Class
