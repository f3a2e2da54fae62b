' Constructor that builds the channel A view and then wires its parts. It sets power and divider
' bit-field names, pin labels, and the connector and generic net lists each part updates.
Partial Public Class level_channela

    Sub New()
        InitializeComponent()
        RenderView()

        'do a little custom specifics

        recv._powerbf = {"ref_tdc_A_pd"}
        recv._linkedcnets = New List(Of Object)() From {negpin.net_io(0), pinp.net_io(0), receiver.net_io(0), channel_divider.net_io(0)}

        pinn._powerbf = {"refA_user_logic_fmt"}
        ' Only the negative pin's connector is linked to negpin here, while channel B also links
        ' the divider.
        negpin._linkedcnets = New List(Of Object)() From {pinn.net_io(0)}
        pinn._linkedgnets = New List(Of net_generic)() From {netn}

        pinn._pinLabel = "3"
        pinp._pinLabel = "2"

        receiver._linkedgnets = New List(Of net_generic)() From {netp, net}
        For Each tc As net_connector In {channel_divider.net_io(0), pinp.net_io(0), pinn.net_io(0)}
            receiver._linkedcnets.Add(tc)
        Next

        receiver._linkedcnets = New List(Of net_connector)() From {channel_divider.net_io(0), pinp.net_io(0), pinn.net_io(0)}

        ' The divider gets two names, R first and then div2.
        channel_divider._dividebfs = {"refA_user_R", "refA_user_div2"}

    End Sub

End Class
