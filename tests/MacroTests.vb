' Macros: VB statements in Config\mcr_*.txt, compiled through Mono's VBCodeProvider (stubs/vbnc).
<Collection("Core")>
Public Class MacroTests
    Private ReadOnly B As Banco

    Public Sub New(ByVal banco As Banco)
        B = banco
    End Sub

    <Fact>
    Public Sub AccendiMacchinaEsegueLaMacroDalSuoFile()
        Dim macro As String = "Laser.NomeLayerSelected = ""Acceso"""
        B.Laser.NuovoJob()
        B.Laser.MacroAccendiMacchina = macro
        Try
            ' Setting the macro writes its text to Config\mcr_am.txt.
            Assert.Equal(macro, IO.File.ReadAllText(IO.Path.Combine(B.Cartella, "Config", "mcr_am.txt")))
            B.Laser.AccendiMacchina()
            ' The macro ran against the core, named Laser in its code, and renamed the selected
            ' layer.
            Assert.Equal("Acceso", B.Laser.NomeLayerSelected)
            Assert.Equal(macro, B.Laser.MacroAccendiMacchina)
        Finally
            ' Empties the macro again, as the shared core and its file outlive this test.
            B.Laser.MacroAccendiMacchina = ""
        End Try
    End Sub

    <Fact>
    Public Sub CompileRestituisceGliErrori()
        Dim risultati = DS4Compiler.Compile("questo non è VB", B.Laser)
        Assert.NotEmpty(risultati.Errors)
        ' A failed compile reports its errors with line positions, counted from 1.
        Assert.True(risultati.Errors(0).Line > 0)
        ' A statement that calls the core compiles with no errors.
        Assert.Empty(DS4Compiler.Compile("Laser.SetZoom(100)", B.Laser).Errors)
    End Sub
End Class
