' Counts connection failures by reason and turns the non-zero counts into a readable summary, next
' to three plain data holders with string properties. AddDisconnect and GetDisconnects share the
' class's per-reason counters: the first adds to one counter per call, and the second reads all of
' them. Nothing here resets the counters, so a summary covers every failure recorded on this
' instance so far.
Imports MahApps.Metro.Controls.Dialogs
Imports System.Windows
Imports System.Threading
Imports System.Windows.Forms
Imports System.Windows.Controls.ContextMenu
Imports Ionic.Zip
Imports System.Security.Cryptography
Imports System.ServiceProcess
Imports Newtonsoft.Json
''' <summary>
''' Holds two string properties and has no behaviour of its own.
''' </summary>
Public Class Tom
    Property FN As String
    Property UN As String
End Class
''' <summary>
''' Size and Hash are kept as strings, so whoever fills them decides how numbers or digests are
''' formatted.
''' </summary>
Public Class ControlMD5
    Property FN As String
    Property UN As String
    Property Size As String
    Property Hash As String
End Class
''' <summary>
''' Holds three string properties with no validation or defaults beyond Nothing.
''' </summary>
Public Class SysInfoUploadResult
    Property ico As String
    Property name As String
    Property info As String
End Class
Partial Module Cross_platform
Partial Friend Class ConnectControl
    ''' <summary>
    ''' Stored as Long, so byte totals larger than the Int32 range still fit.
    ''' </summary>
    Property BytesAllTry As Long
    ''' <summary>
    ''' The reason must equal one of the twelve literal names exactly. Any other string, including
    ''' Nothing or an empty string, matches no Case and leaves every counter unchanged.
    ''' </summary>
    Sub AddDisconnect(reason As String)
        Select Case reason
            Case "NullData"
                NullData = NullData + 1
            Case "NotFound"
                NotFound = NotFound + 1
            Case "ConnectionReset"
                ConnectionReset = ConnectionReset + 1
            Case "ConnectFailure"
                ConnectFailure = ConnectFailure + 1
            Case "ConnectionClosed"
                ConnectionClosed = ConnectionClosed + 1
            Case "KeepAliveFailure"
                KeepAliveFailure = KeepAliveFailure + 1
            Case "ReceiveFailure"
                ReceiveFailure = ReceiveFailure + 1
            Case "RequestCanceled"
                RequestCanceled = RequestCanceled + 1
            Case "SendFailure"
                SendFailure = SendFailure + 1
            Case "Timeout"
                Timeout = Timeout + 1
            Case "GatewayTimeout"
                GatewayTimeout = GatewayTimeout + 1
            Case "ServiceUnavailable"
                ServiceUnavailable = ServiceUnavailable + 1
        End Select
    End Sub
    ''' <summary>
    ''' Lists the counters in a fixed order, whatever order the failures happened in, and skips any
    ''' counter at zero. For example, NotFound = 2 and Timeout = 1 give "NotFound - 2, Timeout - 1".
    ''' </summary>
    Function GetDisconnects() As String
        Dim outSTR As String = ""
        If NullData > 0 Then
            outSTR = String.Format("NullData - {0}", NullData)
        End If
        If NotFound > 0 Then
            ' A separator goes in only when some earlier entry has already been written, so the
            ' result never starts with a comma or ends with one.
            If outSTR.Length > 0 Then
                outSTR = outSTR + ", "
            End If
            outSTR = outSTR + String.Format("NotFound - {0}", NotFound)
        End If
        If ConnectionReset > 0 Then
            If outSTR.Length > 0 Then
                outSTR = outSTR + ", "
            End If
            outSTR = outSTR + String.Format("ConnectionReset - {0}", ConnectionReset)
        End If
        If ConnectFailure > 0 Then
            If outSTR.Length > 0 Then
                outSTR = outSTR + ", "
            End If
            outSTR = outSTR + String.Format("ConnectFailure - {0}", ConnectFailure)
        End If
        If ConnectionClosed > 0 Then
            If outSTR.Length > 0 Then
                outSTR = outSTR + ", "
            End If
            outSTR = outSTR + String.Format("ConnectionClosed - {0}", ConnectionClosed)
        End If
        If KeepAliveFailure > 0 Then
            If outSTR.Length > 0 Then
                outSTR = outSTR + ", "
            End If
            outSTR = outSTR + String.Format("KeepAliveFailure - {0}", KeepAliveFailure)
        End If
        If ReceiveFailure > 0 Then
            If outSTR.Length > 0 Then
                outSTR = outSTR + ", "
            End If
            outSTR = outSTR + String.Format("ReceiveFailure - {0}", ReceiveFailure)
        End If
        If RequestCanceled > 0 Then
            If outSTR.Length > 0 Then
                outSTR = outSTR + ", "
            End If
            outSTR = outSTR + String.Format("RequestCanceled - {0}", RequestCanceled)
        End If
        If SendFailure > 0 Then
            If outSTR.Length > 0 Then
                outSTR = outSTR + ", "
            End If
            outSTR = outSTR + String.Format("SendFailure - {0}", SendFailure)
        End If
        If Timeout > 0 Then
            If outSTR.Length > 0 Then
                outSTR = outSTR + ", "
            End If
            outSTR = outSTR + String.Format("Timeout - {0}", Timeout)
        End If
        If GatewayTimeout > 0 Then
            If outSTR.Length > 0 Then
                outSTR = outSTR + ", "
            End If
            outSTR = outSTR + String.Format("GatewayTimeout - {0}", GatewayTimeout)
        End If
        If ServiceUnavailable > 0 Then
            If outSTR.Length > 0 Then
                outSTR = outSTR + ", "
            End If
            outSTR = outSTR + String.Format("ServiceUnavailable - {0}", ServiceUnavailable)
        End If
        ' Returns an empty string when every counter is zero, so callers can test Length to see
        ' whether any failure was recorded.
        Return outSTR
    End Function
End Class
End Module
