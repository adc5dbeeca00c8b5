' Windows Forms program that opens a VISA session to a frequency counter at the address typed into
' ioType and checks its identity string. It then sets up a 50-point statistics run on the
' channel-1 frequency, waits for the run to finish by polling the event status register, and reads
' the count, minimum, maximum, mean and standard deviation into List1. The Get Statistics button
' drives RunProgram, which calls Check_Error after the readings. Both share the Counter session
' and the connected flag. On any failure they show a message and end the process with End.
Imports VisaComLib
Imports AgilentRMLib

Public Class VISAExample

  Public Sub New()
    MyBase.New()

    'This call is required by the Windows Form Designer.
    InitializeComponent()

    'Add any initialization after the InitializeComponent() call.

  End Sub

  Dim io_mgr As ResourceManager                        'VISA IO manager
  Dim Counter As FormattedIO488                        'FormattedIO488 object
  Dim addr As String                               'variable addr as string
  Dim ReturnedData As String                       'variable ReturnedData as string
  ''' <summary>
  ''' Set False just before Open and True just after it, so the Catch blocks close the IO only when
  ''' a session was actually opened.
  ''' </summary>
  Dim connected As Boolean = False

  <STAThread()> Public Shared Sub Main()
    System.Windows.Forms.Application.Run(New VISAExample)
  End Sub
  Private Sub VISAExample_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
    List1.Items.Add("Connect a 1kHz signal to channel 1;")
    List1.Items.Add("Click on 'Get Statistics' button to get data.")
  End Sub


  Private Sub RunProgram()
    Dim TimeOutValue As Integer
    Dim StartTime As Long
    Dim Deadline As Long
    Try

      io_mgr = New SRMClsClass
      Counter = New FormattedIO488Class

      ' The typed address is uppercased before opening, e.g. "gpib0::3::instr" becomes
      ' "GPIB0::3::INSTR".
      addr = UCase(ioType.Text)


      connected = False
      Counter.IO = io_mgr.Open(addr)
      connected = True
      Counter.IO.Timeout = 2000                'set VISA timeout for 2000 msec 

      'Check instrument ID
      With Counter                                  'identity (*IDN?)
        .WriteString("*IDN?")
        ReturnedData = .ReadString()
        ' Cuts the reply from its first linefeed to the end, e.g. "X" & vbLf gives InStr 2 and
        ' Remove(1, 1), leaving "X". A reply with no linefeed makes InStr return 0 and Remove(-1,
        ' ...) throw, which lands in the Catch below.
        ReturnedData = ReturnedData.Remove(InStr(ReturnedData, vbLf) - 1, Len(ReturnedData) - InStr(ReturnedData, vbLf) + 1)
      End With

      ' InStr gives a position or 0, so the bitwise Or is nonzero, and the test passes, when
      ' either model string appears anywhere in the ID.
      If (InStr(ReturnedData, "53131A") Or InStr(ReturnedData, "53132A")) Then
        List1.Items.Clear()
        List1.Items.Add("Instrument ID is:")
        List1.Items.Add(ReturnedData)
      Else
        MsgBox("Incorrect GPIB address selected; use the correct address!")
        Counter.IO.Close()
        Exit Sub
      End If

      ' Reset counter, clear status, load defaults, init
      With Counter
        ' Brings the counter to defaults with service requests and event status reporting disabled
        ' before the measurement setup below.
        .WriteString("*RST")                          'reset(*RST)
        .WriteString("*CLS")                          'clear status (*CLS)
        .WriteString("*SRE 0")                    'disable service request(*SRE 0)
        .WriteString("*ESE 0")                      'disable event status (*ESE 0)
        .WriteString("STATus:PRESet")                 'preset status
      End With

      ' Do Measurement

        List1.Items.Add("")
        List1.Items.Add("Getting Statistical Data; please wait!")
        ' Repaints the list now, because the polling loop below blocks the UI thread until the
        ' measurement ends.
        List1.Refresh()

        With Counter
          .WriteString("SENSe:FUNCtion:ON ':XNONe:FReQUency 1'")           'measure frequency #1
          .WriteString("DISPlay:WINDow:TEXT:FEED ':CALCulate3'")          'display stats results
          .WriteString("CALCulate3:AVERage:TYPE SDEViation")             'display Standard Dev
          .WriteString("CALCulate3:AVERage:STATe ON")                     'enable statistics
          .WriteString("CALCulate3:AVERage:COUNT 50")                     'number of points
          .WriteString("TRIGger:COUNt:AUTO ON")                       'auto start cycles
          .WriteString("INITiate")                                          'init measurement
          ' *OPC makes the counter set the operation-complete bit in its Standard Event Status
          ' Register once pending work is done; the loop below waits for that.
          .WriteString("*OPC")                                        'set the OPC bit
        End With


        TimeOutValue = 80
        StartTime = Environment.TickCount
        ' Deadline is in milliseconds: a start tick of 5000 gives 5000 + 80 * 1000 = 85000.
        Deadline = StartTime + TimeOutValue * 1000

        ReturnedData = "0"
        ' Val("0" & vbLf) is 0, so the loop keeps polling. Any nonzero *ESR? reply, from the
        ' completion bit or from another status bit, ends it.
        Do While Val(ReturnedData) = 0
          With Counter
            .WriteString("*ESR?")              'check Event Status (*ESR)
            ReturnedData = .ReadString()      'Returned data to ReturnedData
          End With

          ' StartTime is reused to hold the current tick for the deadline test.
          StartTime = Environment.TickCount
          ' On timeout the session is cleared and status reset before closing, and End then stops
          ' the whole application.
          If StartTime > Deadline Then                'if timed out, close communications
            MsgBox("Measurement Timed Out")
            Counter.IO.Clear()
            Counter.WriteString("*CLS")      'clear status (*CLS)
            Counter.IO.Close()
            End
          End If

        Loop


      List1.Items.Clear()
      With Counter
        ' Reports how many points the statistics were taken over.
        .WriteString("CALCulate3:AVERage:COUNt?")
        ReturnedData = .ReadString()                                        'Store returned data
        ReturnedData = ReturnedData.Remove(InStr(ReturnedData, vbLf) - 1, Len(ReturnedData) - InStr(ReturnedData, vbLf) + 1)
        List1.Items.Add("Total count: " & ReturnedData)                               'display count

        'display Minimum (MIN) statistical result 
        .WriteString("CALCulate3:AVERage:TYPE MINimum")
        ' Each TYPE change selects which statistic CALCulate3:DATA? returns, so every query must
        ' follow its own TYPE command. The last one, SDEViation, leaves the display on the type
        ' chosen during setup.
        .WriteString("CALCulate3:DATA?")
        ReturnedData = .ReadString()                                        'Store returned data
        ReturnedData = ReturnedData.Remove(InStr(ReturnedData, vbLf) - 1, Len(ReturnedData) - InStr(ReturnedData, vbLf) + 1)
        List1.Items.Add("")
        List1.Items.Add("MINimum value: " & ReturnedData)

        'display Maximum (MAX) statistical result
        .WriteString("CALCulate3:AVERage:TYPE MAXimum")
        .WriteString("CALCulate3:DATA?")
        ReturnedData = .ReadString()
        ReturnedData = ReturnedData.Remove(InStr(ReturnedData, vbLf) - 1, Len(ReturnedData) - InStr(ReturnedData, vbLf) + 1)
        List1.Items.Add("")
        List1.Items.Add("MAXimum value: " & ReturnedData)

        'display MEAN statistical result
        .WriteString("CALCulate3:AVERage:TYPE MEAN")
        .WriteString("CALCulate3:DATA?")
        ReturnedData = .ReadString()
        ReturnedData = ReturnedData.Remove(InStr(ReturnedData, vbLf) - 1, Len(ReturnedData) - InStr(ReturnedData, vbLf) + 1)
        List1.Items.Add("")
        List1.Items.Add("MEAN value: " & ReturnedData)

        'display Standard Deviation (SDE) statistical result
        .WriteString("CALCulate3:AVERage:TYPE SDEViation")
        .WriteString("CALCulate3:DATA?")
        ReturnedData = .ReadString()
        ReturnedData = ReturnedData.Remove(InStr(ReturnedData, vbLf) - 1, Len(ReturnedData) - InStr(ReturnedData, vbLf) + 1)
        List1.Items.Add("")
        List1.Items.Add("SDEViation value: " & ReturnedData)
      End With


      ' If the counter's error queue holds anything, Check_Error ends the program here, so DONE is
      ' never shown.
      Check_Error("Statistics")

      List1.Items.Add("")
      List1.Items.Add("DONE!")
      Counter.IO.Close()
      EndProg.Focus()
    Catch e As Exception
      ' Shows the full exception text, closes the session only if Open had succeeded, then ends
      ' the application.
      MsgBox(e.ToString())
      If connected Then
        Counter.IO.Close()
      End If
      End

    End Try
  End Sub

  ''' <summary>
  ''' Reads SYSTem:ERRor? repeatedly until the reply's leading number is 0, showing one message box
  ''' per entry labelled with msg. Val takes the leading number of a reply such as -113,"Undefined
  ''' header", giving -113.
  ''' </summary>
  Private Sub Check_Error(ByVal msg As String)
    Dim num As Integer
    Dim errStr As String
    Dim errors As Integer
    Dim errMsg As String
    Try
      With Counter
        .WriteString("SYSTem:ERRor?")               'error queue (SYST:ERR?)
        errStr = .ReadString()                               'Store returned data
        num = Val(errStr)
      End With
      ' errors is an Integer flag; If errors treats 1 as True.
      errors = 0                                        'no errors present
      While num <> 0
        errors = 1                                      'errors exist so set errors trap
        errMsg = "Error in: " & msg & vbLf
        errMsg = errMsg & "Error Number: " & Str(num) & vbLf
        errMsg = errMsg & "Error Message: " & errStr
        MsgBox(errMsg)
        With Counter
          .WriteString("SYSTem:ERRor?")
          errStr = .ReadString()
          num = Val(errStr)
        End With
      End While

      ' After the queue is drained, any reported error clears status, closes the session and ends
      ' the application.
      If errors Then
        Counter.WriteString("*CLS")  'clear status (*CLS)
        Counter.IO.Close()

        End
      End If

    Catch e As Exception
      MsgBox(e.ToString())
      If connected Then
        Counter.IO.Clear()
        Counter.IO.Close()
      End If
      End
    End Try
  End Sub

  ''' <summary>
  ''' Ends the application at once through End; the EndProg button reaches it via EndProg_Click.
  ''' </summary>
  Sub End_Prog()
    End
  End Sub

  ''' <summary>
  ''' Runs the whole measurement synchronously on the UI thread, so the form does not respond until
  ''' RunProgram returns.
  ''' </summary>
  Private Sub GetReadings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GetReadings.Click
    List1.Items.Clear()
    RunProgram()
  End Sub

  Private Sub EndProg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EndProg.Click
    End_Prog()
  End Sub

  Private Sub Label1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label1.Click

  End Sub

  Private Sub ioType_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ioType.TextChanged

  End Sub
End Class
