' Stands in for the host library HomeSeerAPI (an outside library that can't be had): the value/status pairs
' (VSPair) and value/graphic pairs (VGPair) that describe how a device value shows and is controlled, and the
' CAPI control records built from them.
Imports System.Collections.Generic

Namespace HomeSeerAPI.VSVGPairs

    Public Enum VSVGPairType
        SingleValue = 1
        Range = 2
        SingleRange = 3
    End Enum

    ''' <summary>Where a control is drawn in the device's control grid.</summary>
    <Serializable()>
    Public Class RenderLocation
        Public Row As Integer
        Public Column As Integer
        Public ColumnSpan As Integer
    End Class

    ''' <summary>A value (or range of values) of a device with its status text and how it is offered as a control.</summary>
    <Serializable()>
    Public Class VSPair
        Private mControlStatus As ePairStatusControl

        Public PairType As VSVGPairType = VSVGPairType.SingleValue
        Public Value As Double
        Public Status As String = ""
        Public RangeStart As Double
        Public RangeEnd As Double
        Public RangeStatusPrefix As String = ""
        Public RangeStatusSuffix As String = ""
        Public RangeStatusDecimals As Integer
        Public RangeStatusDivisor As Double
        Public ValueOffset As Double
        Public ZeroPadding As Boolean
        Public IncludeValues As Boolean = True
        Public HasScale As Boolean
        Public HasAdditionalData As Boolean
        Public ControlUse As ePairControlUse = ePairControlUse.Not_Specified
        Public Render As Enums.CAPIControlType = Enums.CAPIControlType.Not_Specified
        Public Render_Location As New RenderLocation

        Public Sub New(ControlStatus As ePairStatusControl)
            mControlStatus = ControlStatus
        End Sub

        Public ReadOnly Property ControlStatus As ePairStatusControl
            Get
                Return mControlStatus
            End Get
        End Property

        ''' <summary>The place holder in a status text that is replaced by entry n of the device's additional display data.</summary>
        Public Shared Function AddDataReplace(n As Integer) As String
            Return "@%" & n.ToString & "@"
        End Function

        ''' <summary>The status text for a value of this range: prefix, the value (offset, divided and rounded to
        ''' RangeStatusDecimals when IncludeValues), suffix; "@S@" becomes the scale text and the AddDataReplace
        ''' place holders become the additional display data.</summary>
        Public Function GetRangePairString(ByVal value As Double, ByVal ScaleText As String, ByVal AdditionalData() As String) As String
            Dim s As String = RangeStatusPrefix
            If IncludeValues Then
                Dim v As Double = value + ValueOffset
                If RangeStatusDivisor <> 0 Then v /= RangeStatusDivisor
                Dim dec As Integer = Math.Max(0, RangeStatusDecimals)
                v = Math.Round(v, dec)
                If ZeroPadding Then
                    s &= v.ToString("F" & dec.ToString)
                Else
                    s &= v.ToString(If(dec = 0, "0", "0." & New String("#"c, dec)))
                End If
            End If
            s &= RangeStatusSuffix
            Return ReplaceData(s, ScaleText, AdditionalData)
        End Function

        Private Function ReplaceData(s As String, ScaleText As String, AdditionalData() As String) As String
            If s Is Nothing Then Return ""
            s = s.Replace("@S@", If(HasScale AndAlso ScaleText IsNot Nothing, ScaleText, ""))
            If AdditionalData IsNot Nothing Then
                For i As Integer = 0 To AdditionalData.Length - 1
                    s = s.Replace(AddDataReplace(i), AdditionalData(i))
                Next
            End If
            Return s
        End Function
    End Class

    ''' <summary>A value (or range of values) of a device with the graphic shown for it.</summary>
    <Serializable()>
    Public Class VGPair
        Private mValue As Double

        Public PairType As VSVGPairType = VSVGPairType.SingleValue
        Public Graphic As String = ""
        Public RangeStart As Double
        Public RangeEnd As Double

        Public WriteOnly Property Set_Value As Double
            Set(value As Double)
                mValue = value
            End Set
        End Property

        Public ReadOnly Property Value As Double
            Get
                Return mValue
            End Get
        End Property
    End Class

End Namespace

Namespace HomeSeerAPI.CAPI

    ''' <summary>One control a device offers (built from a control pair): what to send to the device.</summary>
    <Serializable()>
    Public Class CAPIControl
        Public Ref As Integer
        Public Label As String = ""
        Public ControlType As Enums.CAPIControlType
        Public ControlValue As Double
        Public ControlString As String = ""
        Public Range As VSVGPairs.VSPair
    End Class

    Public Enum CAPIControlResponse
        Indeterminate = 0
        All_Success = 1
        Some_Failed = 2
        All_Failed = 3
    End Enum

    Public Interface ICAPIStatus
    End Interface

End Namespace
