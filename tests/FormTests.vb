Public Class FormTests

  <Fact>
  Public Sub StartListsInstructionsAndDefaultAddress()
    Using form As New VISAExample
      form.Show()
      Dim list = CType(form.Controls("List1"), ListBox)
      Assert.Equal({"Connect a 1kHz signal to channel 1;", "Click on 'Get Statistics' button to get data."}, list.Items.Cast(Of String)())
      Assert.Equal("GPIB0::3", form.Controls("ioType").Text)
    End Using
    Application.DoEvents()
  End Sub

End Class
