' Runs the built program as a child process under the test's X display and clicks it with xdotool.
Public Class ProgramTests

  Private Shared Function Start(Optional ByVal counterIdn As String = "") As Process
    Dim info As New ProcessStartInfo("mono", """" & GetType(VISAExample).Assembly.Location & """") With {.UseShellExecute = False, .RedirectStandardOutput = True}
    info.EnvironmentVariables("VISA_COUNTER_IDN") = counterIdn
    Return Process.Start(info)
  End Function

  ''' <summary>Waits for the program's visible window named <paramref name="name"/> (a button is one), clicks it and runs the xdotool commands in <paramref name="keys"/>.</summary>
  Private Shared Sub Click(ByVal app As Process, ByVal name As String, Optional ByVal keys As String = "")
    Using tool = Process.Start(New ProcessStartInfo("xdotool", "search --sync --onlyvisible --pid " & app.Id & " --name ""^" & name & "$"" mousemove --window %1 5 5 click 1" & keys) With {.UseShellExecute = False})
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
    ' First another instrument at GPIB0::3, whose session is closed, then no instrument at GPIB0::5.
    Using app = Start(counterIdn:="STAND-IN,34401A,0,1.0")
      Click(app, "Get Statistics")
      Click(app, "OK")
      Click(app, "GPIB0::3", " key End BackSpace type 5")
      Click(app, "Get Statistics")
      Click(app, "OK")
      AssertEnds(app)
      Assert.DoesNotContain("NullReferenceException", app.StandardOutput.ReadToEnd())
    End Using
  End Sub

End Class
