' Stand-in for the 53131A/53132A frequency counter, sitting on the stand-in VISA bus (VisaCom.vb).
' No instrument can be attached here. It answers the SCPI commands that the form sends and
' computes its statistics from its input signal. Settings, read from the environment when used:
'   VISA_COUNTER_ADDRESS  its address (default GPIB0::3)
'   VISA_COUNTER_IDN      its *IDN? reply (default STAND-IN,53131A,0,1.0)
'   VISA_COUNTER_SIGNAL   a text file that is its input signal, one frequency reading in Hz a line
Friend Class FrequencyCounter
  Inherits VisaComLib.Instrument

  Private Shared ReadOnly StatisticTypes As String() = {"MINimum", "MAXimum", "MEAN", "SDEViation"}
  Private StatisticType As String
  Private Count As Integer
  Private Measuring As Boolean                 'INITiate started a measurement that has not completed
  Private Readings As Double()                 'the completed measurement's readings
  Private EventStatus As Integer
  Private ReadOnly Errors As New Queue(Of String)

  Public Sub New()
    Reset()
  End Sub

  Private Shared Function Setting(ByVal name As String, ByVal fallback As String) As String
    Dim value = Environment.GetEnvironmentVariable(name)
    Return If(String.IsNullOrEmpty(value), fallback, value)
  End Function

  Public Overrides Function Answers(ByVal address As String) As Boolean
    Return UCase(Setting("VISA_COUNTER_ADDRESS", "GPIB0::3")) = address
  End Function

  Private Sub Reset()
    StatisticType = "MEAN"
    Count = 100
    Measuring = False
    Readings = Nothing
  End Sub

  ''' <summary>True when the header is the pattern's long form or its short form (the capitals and digits), in any case.</summary>
  Private Shared Function Matches(ByVal header As String, ByVal pattern As String) As Boolean
    Dim nodes = header.Split(":"c), names = pattern.Split(":"c)
    If nodes.Length <> names.Length Then Return False
    For i = 0 To names.Length - 1
      Dim shortForm = New String(names(i).Where(Function(c) Not Char.IsLower(c)).ToArray())
      If Not (String.Equals(nodes(i), names(i), StringComparison.OrdinalIgnoreCase) OrElse String.Equals(nodes(i), shortForm, StringComparison.OrdinalIgnoreCase)) Then Return False
    Next
    Return True
  End Function

  Private Sub Reply(ByVal text As String)
    Output.Enqueue(text & vbLf)
  End Sub

  Public Overrides Sub Receive(ByVal message As String)
    Dim parts = message.Trim().Split(New Char() {" "c}, 2)
    Dim header = parts(0).TrimStart(":"c)
    Dim parameter = If(parts.Length > 1, parts(1).Trim(), "")
    Select Case True
      Case Matches(header, "*IDN?")
        Reply(Setting("VISA_COUNTER_IDN", "STAND-IN,53131A,0,1.0"))
      Case Matches(header, "*RST")
        Reset()
      Case Matches(header, "*CLS")
        EventStatus = 0
        Errors.Clear()
      Case Matches(header, "*SRE"), Matches(header, "*ESE"), Matches(header, "STATus:PRESet"), Matches(header, "SENSe:FUNCtion:ON"),
           Matches(header, "DISPlay:WINDow:TEXT:FEED"), Matches(header, "TRIGger:COUNt:AUTO"), Matches(header, "CALCulate3:AVERage:STATe")
      Case Matches(header, "CALCulate3:AVERage:TYPE")
        StatisticType = If(StatisticTypes.FirstOrDefault(Function(t) Matches(parameter, t)), StatisticType)
      Case Matches(header, "CALCulate3:AVERage:COUNt")
        Count = CInt(Val(parameter))
      Case Matches(header, "CALCulate3:AVERage:COUNt?")
        Reply(CStr(Count))
      Case Matches(header, "INITiate")
        Dim path = Setting("VISA_COUNTER_SIGNAL", "")
        Dim signal = If(IO.File.Exists(path), IO.File.ReadAllLines(path).Where(Function(l) l.Trim() <> "").Select(Function(l) Double.Parse(l, CultureInfo.InvariantCulture)).ToArray(), New Double() {})
        ' With fewer readings than Count the measurement never completes, as with no signal connected.
        Measuring = signal.Length < Count
        Readings = If(Measuring, Nothing, signal.Take(Count).ToArray())
      Case Matches(header, "*OPC")
        If Not Measuring Then EventStatus = EventStatus Or 1
      Case Matches(header, "*ESR?")
        Reply(CStr(EventStatus))
        EventStatus = 0
      Case Matches(header, "CALCulate3:DATA?")
        If Readings IsNot Nothing Then Reply(Statistic().ToString("+0.00000000000000E+000;-0.00000000000000E+000", CultureInfo.InvariantCulture))
      Case Matches(header, "SYSTem:ERRor?")
        Reply(If(Errors.Count > 0, Errors.Dequeue(), "+0,""No error"""))
      Case Else
        Errors.Enqueue("-113,""Undefined header""")
    End Select
  End Sub

  Private Function Statistic() As Double
    Dim mean = Readings.Average()
    Select Case StatisticType
      Case "MINimum" : Return Readings.Min()
      Case "MAXimum" : Return Readings.Max()
      Case "MEAN" : Return mean
      Case Else : Return Math.Sqrt(Readings.Sum(Function(r) (r - mean) ^ 2) / (Readings.Length - 1))
    End Select
  End Function
End Class
