' Stand-in for the VISA COM I/O library (VisaComLib and its resource manager, AgilentRMLib).
' No VISA driver or instrument bus is on this machine: sessions are opened to the instruments
' that sit on the stand-in bus below, and messages go straight to them.

Namespace VisaComLib

  Public Interface ResourceManager
    Function Open(ByVal ResourceName As String) As IMessage
  End Interface

  ''' <summary>A message-based session to one instrument.</summary>
  Public Interface IMessage
    Property Timeout As Integer
    Sub Clear()
    Sub Close()
  End Interface

  Public Interface FormattedIO488
    Property IO As IMessage
    Sub WriteString(ByVal data As String)
    Function ReadString() As String
  End Interface

  ''' <summary>A device on the stand-in bus: it takes messages and queues its replies.</summary>
  Friend MustInherit Class Instrument
    Friend ReadOnly Output As New Queue(Of String)
    Public MustOverride Function Answers(ByVal address As String) As Boolean
    Public MustOverride Sub Receive(ByVal message As String)
  End Class

  Friend Module Bus
    Friend ReadOnly Instruments As New List(Of Instrument) From {New FrequencyCounter()}
  End Module

  Friend Class MessageSession
    Implements IMessage

    Private ReadOnly Device As Instrument
    Private Closed As Boolean

    Friend Sub New(ByVal device As Instrument)
      Me.Device = device
    End Sub

    Public Property Timeout As Integer = 2000 Implements IMessage.Timeout

    Friend ReadOnly Property Instrument As Instrument
      Get
        If Closed Then Throw New Runtime.InteropServices.COMException("VI_ERROR_INV_OBJECT: the session is closed.")
        Return Device
      End Get
    End Property

    Public Sub Clear() Implements IMessage.Clear
      Instrument.Output.Clear()
    End Sub

    Public Sub Close() Implements IMessage.Close
      Closed = True
    End Sub
  End Class

  Public Class FormattedIO488Class
    Implements FormattedIO488

    Public Property IO As IMessage Implements FormattedIO488.IO

    Public Sub WriteString(ByVal data As String) Implements FormattedIO488.WriteString
      CType(IO, MessageSession).Instrument.Receive(data)
    End Sub

    Public Function ReadString() As String Implements FormattedIO488.ReadString
      Dim output = CType(IO, MessageSession).Instrument.Output
      If output.Count = 0 Then Throw New Runtime.InteropServices.COMException("VI_ERROR_TMO: A timeout occurred.")
      Return output.Dequeue()
    End Function
  End Class

End Namespace

Namespace AgilentRMLib

  Public Class SRMClsClass
    Implements VisaComLib.ResourceManager

    Public Function Open(ByVal ResourceName As String) As VisaComLib.IMessage Implements VisaComLib.ResourceManager.Open
      For Each device In VisaComLib.Bus.Instruments
        If device.Answers(ResourceName) Then Return New VisaComLib.MessageSession(device)
      Next
      Throw New Runtime.InteropServices.COMException("VI_ERROR_RSRC_NFOUND: No instrument at " & ResourceName & ".")
    End Function
  End Class

End Namespace
