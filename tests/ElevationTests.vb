''' <summary>IMPALTGH against stubs/elevation.py, and the evaluation-expired notice.</summary>
Public Class ElevationTests
    Private Server As Process
    Private Service, XALT As String

    <OneTimeSetUp>
    Public Sub StartServer()
        Dim port As String = Nothing
        ' The stub server prints its port as its first output line, which Serve reads back.
        Server = Harness.Serve("python3", "elevation.py", "", port)
        Service = "http://127.0.0.1:" & port & "/elevation/xml"
        ' Points the elevation address at the local server for the whole fixture, keeping the old
        ' value to restore.
        XALT = Harness.Setting("XALT", Service)
    End Sub

    <OneTimeTearDown>
    Public Sub StopServer()
        Server.Kill()
        Harness.Setting("XALT", XALT)
    End Sub

    <Test>
    Public Sub IMPALTGH_AnswersTheStatusAndElevationOfTheNearestPoint()
        Assert.AreEqual("(""OK"" ""760.0"")", Harness.Run("(IMPALTGH ""-23.55"" ""-46.63"" ""K"")"))
        Assert.AreEqual("(""OK"" ""1172.0"")", Harness.Run("(IMPALTGH ""-15.8"" ""-47.9"" ""K"")"))
    End Sub

    <Test>
    Public Sub IMPALTGH_AnswersTheDenialOrNothingWithElevation0()
        ' An empty third argument is answered with REQUEST_DENIED, and the elevation then comes
        ' back as 0.
        Assert.AreEqual("(""REQUEST_DENIED"" ""0"")", Harness.Run("(IMPALTGH ""-23.55"" ""-46.63"" """")"))
        ' Port 1 has no listener, so the request fails: empty status and elevation 0; Finally
        ' points XALT back at the server.
        Harness.Setting("XALT", "http://127.0.0.1:1/elevation/xml")
        Try
            Assert.AreEqual("("""" ""0"")", Harness.Run("(IMPALTGH ""-23.55"" ""-46.63"" ""K"")"))
        Finally
            Harness.Setting("XALT", Service)
        End Try
    End Sub

    <Test>
    Public Sub PELROTORDTH000_ShowsOneMessageADayThenTheNotice()
        Dim notice As String = Nothing
        ' The callback records the caption of the window the job opens, then closes it.
        Assert.AreEqual("""OKX""", Harness.Run("(PELROTORDTH000 ""3"")", window:=
            Sub(form)
                notice = form.Text
                form.Close()
            End Sub))
        ' Argument "3" gives one box per day, 1 to 3, each naming the 3-of-30 expiry.
        CollectionAssert.AreEqual({1, 2, 3}.Select(Function(day) day & " >>> 3 / 30 DIAS DE AVALIAÇÃO EXPIRADO!"), Harness.Boxes)
        Assert.AreEqual("AVALIAÇÃO EXPIRADA", notice)
        ' With "0" no box is shown.
        Harness.Run("(PELROTORDTH000 ""0"")")
        Assert.IsEmpty(Harness.Boxes)
    End Sub

End Class
