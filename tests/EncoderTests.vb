''' <summary>
''' Building three encoder nodes appends each node's Encoder to the shared
''' Wmx_ControlerBase.Card.Encoder list in construction order, and each encoder's MyNum equals its
''' index in that list.
''' </summary>
Public Class EncoderTests
    <Fact>
    Public Sub NodesRegisterTheirEncodersInOrder()
        Dim encoders = Wmx_ControlerBase.Card.Encoder
        Dim before = encoders.Count
        Dim nodes = Enumerable.Range(0, 3).Select(Function(i) New Wmx_Encoder_Node(New WMX3ApiCLR.EcApiCLR.EcSlaveInfo, 0, 0, 1, 0, 0)).ToList()
        Assert.Equal(nodes.Select(Function(n) n.Encoder), encoders.Skip(before))
        Assert.Equal(Enumerable.Range(0, encoders.Count), encoders.Select(Function(e) e.MyNum))
    End Sub
End Class
