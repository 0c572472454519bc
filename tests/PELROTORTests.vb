''' <summary>Jobs of PELROTOR.vb that need no server and no drive.</summary>
Public Class PELROTORTests

    <Test>
    Public Sub ABRE_URL_EchoesLinksAndOtherText()
        Assert.AreEqual("""https://example.com""", Harness.Run("(ABRE_URL ""https://example.com"")"))
        Assert.AreEqual("""ftp:/not a link""", Harness.Run("(ABRE_URL ""ftp:/not a link"")"))
    End Sub

End Class
