' Drives the form in this process, created and shown as Main does.
Public Class FormTests

  ''' <summary>
  ''' Returns the List1 list box items as strings, in display order, so tests check what the window
  ''' shows.
  ''' </summary>
  Private Shared Function Items(ByVal form As Form) As String()
    Return CType(form.Controls("List1"), ListBox).Items.Cast(Of String)().ToArray()
  End Function

  <Fact>
  Public Sub StartListsInstructionsAndDefaultAddress()
    Using form As New VISAExample
      form.Show()
      Assert.Equal({"Connect a 1kHz signal to channel 1;", "Click on 'Get Statistics' button to get data."}, Items(form))
      Assert.Equal("GPIB0::3", form.Controls("ioType").Text)
    End Using
    ' Lets the message loop handle what the disposed form left queued before the next test runs.
    Application.DoEvents()
  End Sub

  <Fact>
  Public Sub GetStatisticsListsTheStatisticsOfTheFirst50Readings()
    ' 50 distinct readings, then one far off that a count of 50 leaves out.
    Dim readings = Enumerable.Range(0, 50).Select(Function(i) 1000 + (i * 37 Mod 50 - 25) / 8).ToArray()
    ' Since 37 and 50 share no factor, i * 37 Mod 50 gives each of 0 to 49 once, so the readings
    ' are distinct and run from 996.875 to 1003.
    Dim signal = IO.Path.GetTempFileName()
    IO.File.WriteAllLines(signal, readings.Concat({5000.0}).Select(Function(r) r.ToString(CultureInfo.InvariantCulture)))
    Environment.SetEnvironmentVariable("VISA_COUNTER_SIGNAL", signal)
    Using form As New VISAExample
      form.Show()
      CType(form.Controls("GetReadings"), Button).PerformClick()
      Dim shown = Items(form).Where(Function(i) i <> "").ToArray()
      Dim mean = readings.Average()
      Dim expected = {readings.Min(), readings.Max(), mean, Math.Sqrt(readings.Sum(Function(r) (r - mean) ^ 2) / 49)}
      Assert.Equal("Total count: 50", shown(0))
      For i = 0 To 3
        Dim label = {"MINimum", "MAXimum", "MEAN", "SDEViation"}(i) & " value: "
        Assert.StartsWith(label, shown(i + 1))
        Assert.Equal(expected(i), Double.Parse(shown(i + 1).Substring(label.Length), CultureInfo.InvariantCulture), 9)
      Next
      ' With blank lines dropped, only DONE! may follow the four statistics.
      Assert.Equal({"DONE!"}, shown.Skip(5))
    End Using
    Application.DoEvents()
  End Sub

  <Fact>
  Public Sub GetStatisticsWithAnotherInstrumentShowsTheMessageAndKeepsTheWindow()
    Environment.SetEnvironmentVariable("VISA_COUNTER_IDN", "STAND-IN,34401A,0,1.0")
    Dim messages As New List(Of String)
    Using form As New VISAExample, dismiss As New Timer With {.Interval = 100}
      ' The timer ticks inside the message box's loop; Mono's message box keeps its text in msgbox_text.
      AddHandler dismiss.Tick, Sub()
                                 ' PerformClick waits until the message box closes, so this
                                 ' handler, run by the box's own loop, records and closes each
                                 ' form other than the main one.
                                 For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot form).ToArray()
                                   messages.Add(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
                                   box.Close()
                                 Next
                               End Sub
      form.Show()
      dismiss.Start()
      CType(form.Controls("GetReadings"), Button).PerformClick()
      Assert.Equal({"Incorrect GPIB address selected; use the correct address!"}, messages)
      Assert.True(form.Visible)
    End Using
    ' Cleared so later tests get the default *IDN? reply.
    Environment.SetEnvironmentVariable("VISA_COUNTER_IDN", Nothing)
    Application.DoEvents()
  End Sub

End Class
