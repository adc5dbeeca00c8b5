' Runs the built program as a child process under the test's X display and clicks it with xdotool.
Public Class ProgramTests

  Private Shared Function Start(Optional ByVal counterAddress As String = "GPIB0::3") As Process
    Dim info As New ProcessStartInfo("mono", """" & GetType(VISAExample).Assembly.Location & """") With {.UseShellExecute = False}
    info.EnvironmentVariables("VISA_COUNTER_ADDRESS") = counterAddress
    Return Process.Start(info)
  End Function

  ''' <summary>Waits for the program's visible window named <paramref name="name"/> (a button is one) and clicks it.</summary>
  Private Shared Sub Click(ByVal app As Process, ByVal name As String)
    Using tool = Process.Start(New ProcessStartInfo("xdotool", "search --sync --onlyvisible --pid " & app.Id & " --name ""^" & name & "$"" mousemove --window %1 5 5 click 1") With {.UseShellExecute = False})
      Dim done = tool.WaitForExit(30000)
      If Not done Then tool.Kill()
      Assert.True(done, "no window named " & name)
    End Using
  End Sub

  Private Shared Sub AssertEnds(ByVal app As Process)
    Dim ended = app.WaitForExit(10000)
    If Not ended Then app.Kill()
    Assert.True(ended)
  End Sub

  <Fact>
  Public Sub ExitEndsTheProgram()
    Using app = Start()
      Click(app, "Exit")
      AssertEnds(app)
    End Using
  End Sub

  <Fact>
  Public Sub GetStatisticsWithNoInstrumentShowsTheErrorAndEnds()
    Using app = Start(counterAddress:="GPIB0::5")
      Click(app, "Get Statistics")
      Click(app, "OK")
      AssertEnds(app)
    End Using
  End Sub

End Class
