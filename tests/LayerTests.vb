''' <summary>
''' Drives layer management on the shared core and checks each step against the names that
''' ModificataListaLayer passes out, following the selection alongside. The list is traced through
''' additions, renaming the selected layer, a move, an ignored out-of-range selection, and removals
''' down to the last layer, which stays.
''' </summary>
<Collection("Core")>
Public Class LayerTests
    Private ReadOnly B As Banco

    Public Sub New(ByVal banco As Banco)
        B = banco
    End Sub

    <Fact>
    Public Sub AggiungiSpostaRimuoviLayer()
        Dim nomi() As Object = Nothing
        Dim h As Global.DS4Core.DS4Core.ModificataListaLayerEventHandler = Sub(items) nomi = items
        AddHandler B.Laser.ModificataListaLayer, h
        Try
            With B.Laser
                .NuovoJob()
                Assert.Equal({"Layer 1"}, nomi)
                .AddLayer(1)
                Assert.Equal(1, .LayerSelected)
                .NomeLayerSelected = "B"
                .AddLayer(0)
                .NomeLayerSelected = "A"
                .SpostaLayer(2)
                Assert.Equal({"Layer 1", "B", "A"}, nomi)
                Assert.Equal(2, .LayerSelected)
                ' An index past the last layer is ignored, and the selection stays at 2.
                .LayerSelected = 5
                Assert.Equal(2, .LayerSelected)
                .LayerSelected = 0
                Assert.Equal("Layer 1", .NomeLayerSelected)
                .LayerSelected = 2
                .RemoveLayer()
                Assert.Equal({"Layer 1", "B"}, nomi)
                ' Removing the selected third layer moves the selection to the layer before it.
                Assert.Equal("B", .NomeLayerSelected)
                .RemoveLayer()
                .RemoveLayer()
                ' The job keeps its last layer: removing it again still leaves Layer 1.
                Assert.Equal({"Layer 1"}, nomi)
            End With
        Finally
            ' Unhooked because the core and its event outlive this test.
            RemoveHandler B.Laser.ModificataListaLayer, h
        End Try
    End Sub
End Class
