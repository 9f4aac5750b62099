Imports System.IO
Imports System.Windows.Forms
Imports AimMobleApp

''' <summary>003: the program starts its main screen with its settings, statuses and scanner.</summary>
Public Class AppStartTests

    <Fact>
    Public Sub MainScreenStartsAndTakesAScan()
        FormDriver.PlaceSettings()
        Console.SetIn(New StringReader("12345" & vbLf))
        Using Driver As New FormDriver(), Main As New frmMain()
            Main.Show()
            Dim Message As Label = FormDriver.Find(Of Label)(Main, "lblMessage")
            Assert.True(FormDriver.PumpUntil(Function() Message.Text = "Scan Operation PN"))
            Assert.Equal("Disconnected", FormDriver.Find(Of Label)(Main, "lblReaderStatus").Text)
            Assert.Equal("Off-Line", FormDriver.Find(Of Label)(Main, "lblHostStatus").Text)
            Assert.True(FormDriver.PumpUntil(Function() Driver.Messages.Count > 0))
            ' The scan reached the Operation PN box and was looked up; no host copy knows it.
            Assert.Equal("Invalid Routed Part Nbr(12345)", Driver.Messages(0))
            Main.Close()
        End Using
    End Sub
End Class
