' Provides module-wide helpers: members named like legacy VB runtime ones, a decoder that turns
' hex text back into a string, a timed wait object, and enums and structures for logging, database
' actions and interface data. DecodeHex2 is the public entry. Text starting with a fixed
' 16-character marker goes to DecodeHexW; other text is read as two hex digits per byte. Both
' decoders swap the thread's current culture while parsing and restore the saved one afterwards.
Imports System.Text
Imports System.Threading
Imports System.Security.Cryptography
Imports System.Web

Partial Module Util

#Region "VB6 Compatible"

    ''' <summary>
    ''' Error state lives in shared fields, so every caller on every thread sees one set of values;
    ''' Clear leaves them unchanged.
    ''' </summary>
    Public Class Err

        Public Shared Number As Integer = 0
        Public Shared Erl As Integer = 0
        Public Shared Description As String = ""

        Public Shared Sub Clear()
        End Sub

    End Class

    Public Class Application

        Public Shared Sub DoEvents()
        End Sub

        Public Shared Function ProductVersion() As String
            Return My.Application.Info.Version.ToString
        End Function

    End Class

#End Region

#Region "Decode Extension"

    Public Function DecodeHex2(ByRef txt As String, Optional culture As System.Globalization.CultureInfo = Nothing) As String
        Dim ret As String = ""
        Try
            If String.IsNullOrEmpty(txt) Then Return ""
            ' Double check for a true coded unicode string
            If Len(txt) > 15 Then
                If Left(txt, 16) = "FF00FF11FF22FFAA" Then Return DecodeHexW(txt, culture)
            End If
            ' Upper bound (Len-2)/2 gives one slot per two hex digits, e.g. six digits give bound
            ' 2, three bytes.
            Dim buff((Len(txt) - 2) / 2) As Byte
            Dim Save As System.Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
            If Not IsNothing(culture) Then System.Threading.Thread.CurrentThread.CurrentCulture = culture
            For i As Integer = 1 To Len(txt) - 1 Step 2
                buff(((i - 1) / 2)) = Convert.ToByte(Mid(txt, i, 2), 16)
            Next
            ' A leading three-byte UTF-8 preamble is skipped and the rest decoded as UTF-8;
            ' otherwise every byte goes through Encoding.Default.
            If buff.Length > 2 AndAlso (buff(0) = Text.Encoding.UTF8.GetPreamble()(0) AndAlso buff(1) = Text.Encoding.UTF8.GetPreamble()(1) AndAlso buff(2) = Text.Encoding.UTF8.GetPreamble()(2)) Then
                ret = System.Text.Encoding.UTF8.GetString(buff, 3, buff.Length - 3)
            Else
                ret = System.Text.Encoding.Default.GetString(buff, 0, buff.Length)
            End If
            System.Threading.Thread.CurrentThread.CurrentCulture = Save
        Catch Ex As Exception
        End Try
        ' Parse failures fall into the empty Catch before ret is assigned, so bad hex yields an
        ' empty string instead of an exception.
        Return ret
    End Function

    Private Function DecodeHexW(ByRef txt As String, Optional culture As System.Globalization.CultureInfo = Nothing) As String
        Dim i As Integer, val As Integer
        Dim sb As New System.Text.StringBuilder
        Dim Save As System.Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        If Not IsNothing(culture) Then System.Threading.Thread.CurrentThread.CurrentCulture = culture
        If txt Is Nothing Then
            Throw New ArgumentException("Invalid (null) value passed", "txt")
        ElseIf Left(txt, 16) <> "FF00FF11FF22FFAA" Then
            Throw New ArgumentException("Invalid Encoding", "txt")
        ElseIf Len(txt) Mod 4 <> 0 Then
            Throw New ArgumentException("Invalid encoded string length", "txt")
        End If
        ' Reads four hex digits per UTF-16 code unit after the marker, e.g. group 0041 gives 65,
        ' then ChrW(65).
        For i = 17 To Len(txt) - 1 Step 4
            val = Convert.ToInt32(Mid(txt, i, 4), 16)
            sb.Append(ChrW(val).ToString)
        Next
        System.Threading.Thread.CurrentThread.CurrentCulture = Save
        Return sb.ToString
    End Function

#End Region

    Friend Class WaitTaskClass

        Friend PeriodMS As Double
        Friend Finished As Boolean

        ''' <summary>
        ''' Waiting on an event that is never set just blocks for PeriodMS milliseconds, rounded by
        ''' CInt; zero or negative skips the wait, and Finished is set either way.
        ''' </summary>
        Public Sub WaitPeriod()
            Using wh As New Threading.ManualResetEvent(False)
                If PeriodMS > 0 Then wh.WaitOne(CInt(PeriodMS))
            End Using
            Finished = True
        End Sub
    End Class

    Friend Enum LogType As Integer
        LOG_INFO = 0
        LOG_ERROR = 1
        LOG_WARNING = 2
        LOG_DEBUG = 4
        LOG_DEBUG_COMM = 8
        LOG_DEBUG_SECURITY = &H10
        LOG_DEBUG_EXEC = &H20
        ''' <summary>
        ''' 48 equals &amp;H10 Or &amp;H20, so a bitwise test for either flag also matches this
        ''' value.
        ''' </summary>
        LOG_DEBUG_DB = 48
        LOG_NODECHANGE = 64
        LOG_SETNEWLEVEL = 128
        LOG_DEBUG_HEALTH = 256

    End Enum

    <Serializable()>
    Friend Enum DBDoWhat As Integer
        SaveEverything = 0
        SaveZWScene = 1
        SaveZWNetwork = 2
        SaveZWDevice = 3
        DeleteZWScene = 4
        DeleteZWNetwork = 5
        DeleteZWDevice = 6
    End Enum

    Friend Structure strLogHold
        Dim sType As String
        Dim sMessage As String
    End Structure

    Public Structure TempIFInfo
        Dim HomeID As String
        Dim Unique As String
        Dim IsMain As Boolean
    End Structure

    Friend Structure strAction
        Dim ActObj As EvACT_ZWAVE
        Dim Result As Boolean
    End Structure

End Module
