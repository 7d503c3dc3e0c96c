''' <summary>
''' Plain data holders for infrared code records. Five small types each carry an integer ID and one
''' or two text values. IR_Codes holds integer IDs next to a code sequence stored as comma-separated
''' text, and IR_Data bundles one object of each type. Every string property returns "" instead of
''' Nothing and trims text on set, so callers never need a Nothing check. CodesArray converts
''' between the stored text and a UShort array in both directions.
''' </summary>
Module Classes_Infrared
    Friend Class IR_ZWCompany
#Region "Fields"
        Public ID As Integer
        ''' <summary>
        ''' Company_ID is text here, while IR_ZWProduct.Company_ID and IR_Codes.ZWCompany_ID are
        ''' Integers, so comparing them needs an explicit conversion.
        ''' </summary>
        Private mvarCompany_ID As String = ""
        Private mvarCompany_Name As String = ""
#End Region
#Region "Properties"
        Public Property Company_ID As String
            Get
                ' Stores "" back into the field, so the value returned is always a real string and
                ' later reads find it already set.
                If mvarCompany_ID Is Nothing Then mvarCompany_ID = ""
                Return mvarCompany_ID
            End Get
            Set(value As String)
                ' A Nothing value is kept as "", and any other value is trimmed, so "  Acme "
                ' reads back as "Acme".
                If value Is Nothing Then
                    mvarCompany_ID = ""
                Else
                    mvarCompany_ID = value.Trim()
                End If
            End Set
        End Property
        Public Property Company_Name As String
            Get
                If mvarCompany_Name Is Nothing Then mvarCompany_Name = ""
                Return mvarCompany_Name
            End Get
            Set(value As String)
                If value Is Nothing Then
                    mvarCompany_Name = ""
                Else
                    mvarCompany_Name = value.Trim()
                End If
            End Set
        End Property
#End Region
    End Class
    Friend Class IR_Manufacturer
#Region "Fields"
        Public ID As Integer
        Private mvarMFG_Name As String = ""
#End Region
#Region "Properties"
        Public Property MFG_Name As String
            Get
                If mvarMFG_Name Is Nothing Then mvarMFG_Name = ""
                Return mvarMFG_Name
            End Get
            Set(value As String)
                If value Is Nothing Then
                    mvarMFG_Name = ""
                Else
                    mvarMFG_Name = value.Trim()
                End If
            End Set
        End Property
#End Region
    End Class
    Friend Class IR_Region
#Region "Fields"
        Public ID As Integer
        Private mvarRegion_Name As String = ""
#End Region
#Region "Properties"
        Public Property Region_Name As String
            Get
                If mvarRegion_Name Is Nothing Then mvarRegion_Name = ""
                Return mvarRegion_Name
            End Get
            Set(value As String)
                If value Is Nothing Then
                    mvarRegion_Name = ""
                Else
                    mvarRegion_Name = value.Trim()
                End If
            End Set
        End Property
#End Region
    End Class
    Friend Class IR_ZWProduct
#Region "Fields"
        Public ID As Integer
        ''' <summary>
        ''' An Integer, unlike the text Company_ID of IR_ZWCompany.
        ''' </summary>
        Public Company_ID As Integer
        Private mvarCompany_Prod_ID As String = ""
        Private mvarCompany_Prod_Type As String = ""
#End Region
#Region "Properties"
        Public Property Company_Prod_ID As String
            Get
                If mvarCompany_Prod_ID Is Nothing Then mvarCompany_Prod_ID = ""
                Return mvarCompany_Prod_ID
            End Get
            Set(value As String)
                If value Is Nothing Then
                    mvarCompany_Prod_ID = ""
                Else
                    mvarCompany_Prod_ID = value.Trim()
                End If
            End Set
        End Property
        Public Property Company_Prod_Type As String
            Get
                If mvarCompany_Prod_Type Is Nothing Then mvarCompany_Prod_Type = ""
                Return mvarCompany_Prod_Type
            End Get
            Set(value As String)
                If value Is Nothing Then
                    mvarCompany_Prod_Type = ""
                Else
                    mvarCompany_Prod_Type = value.Trim()
                End If
            End Set
        End Property
#End Region
    End Class
    Friend Class IR_Device
#Region "Fields"
        Public ID As Integer
        Private mvarDevice_Name As String = ""
#End Region
#Region "Properties"
        Public Property Device_Name As String
            Get
                If mvarDevice_Name Is Nothing Then mvarDevice_Name = ""
                Return mvarDevice_Name
            End Get
            Set(value As String)
                If value Is Nothing Then
                    mvarDevice_Name = ""
                Else
                    mvarDevice_Name = value.Trim()
                End If
            End Set
        End Property
#End Region
    End Class
    Friend Class IR_Codes
#Region "Fields"
        ''' <summary>
        ''' The five ID fields below are plain integers that the shown code never checks or looks
        ''' up.
        ''' </summary>
        Public ID As Integer
        Public ZWCompany_ID As Integer
        Public Manufacturer_ID As Integer
        Public Region_ID As Integer
        Public ZWProduct_ID As Integer
        Public Device_ID As Integer
        Private mvarCodes As String = ""
#End Region
#Region "Properties"
        ''' <summary>
        ''' Holds the text form of the code list that CodesArray reads and writes. Setting it only
        ''' trims the text, so it can hold text that CodesArray cannot fully parse.
        ''' </summary>
        Public Property Codes As String
            Get
                If mvarCodes Is Nothing Then mvarCodes = ""
                Return mvarCodes
            End Get
            Set(value As String)
                If value Is Nothing Then
                    mvarCodes = ""
                Else
                    mvarCodes = value.Trim()
                End If
            End Set
        End Property
        ''' <summary>
        ''' The getter parses mvarCodes on every read and returns a new array each time, so changing
        ''' the returned array does not change the stored text.
        ''' </summary>
        Public Property CodesArray() As UShort()
            Get
                Dim ListUS As New List(Of UShort)

                If mvarCodes Is Nothing Then Return ListUS.ToArray
                ' Empty or all-whitespace text gives an empty array, never Nothing.
                If String.IsNullOrEmpty(mvarCodes.Trim) Then Return ListUS.ToArray

                '1,2,3,4
                Dim sArray() As String = Nothing
                ' Example: " 1, 2,,x,70000" splits into five pieces. The empty piece is skipped,
                ' and " 1" and " 2" parse because TryParse accepts surrounding spaces. "x" and
                ' "70000" (above 65535) fail and are dropped without notice, so the result is
                ' {1,2}. Reading and then writing the array back can therefore lose entries.
                sArray = mvarCodes.Split(","c)
                If sArray Is Nothing Then Return ListUS.ToArray
                If sArray.Length = 0 Then Return ListUS.ToArray
                Dim value As UInt16

                For Each num As String In sArray
                    If num Is Nothing Then Continue For
                    If String.IsNullOrEmpty(num.Trim) Then Continue For

                    Try
                        If UInt16.TryParse(num, value) Then
                            ListUS.Add(value)
                        End If
                    Catch ex As Exception

                    End Try

                Next

                Return ListUS.ToArray

            End Get
            Set(ByVal value() As UInt16)
                ' Both a Nothing array and an empty array clear the text to "".
                If value Is Nothing Then
                    mvarCodes = ""
                    Exit Property
                End If

                If value.Length < 1 Then
                    mvarCodes = ""
                Else

                    Dim nTemp As String = ""

                    For Each num1 As UInt16 In value
                        ' An empty nTemp marks the first element, which gets no leading comma.
                        ' This works because a UInt16 never formats as an empty string.
                        If String.IsNullOrEmpty(nTemp) Then
                            nTemp &= num1.ToString
                        Else
                            ' {10,20,300} becomes "10,20,300" with no spaces, and the getter
                            ' parses that back to the same values.
                            nTemp &= "," & num1.ToString
                        End If
                    Next

                    ' Writes the field directly rather than going through Codes, which is harmless
                    ' because the joined text has no surrounding whitespace to trim.
                    mvarCodes = nTemp

                End If

            End Set
        End Property
#End Region

    End Class
    ''' <summary>
    ''' Every reference starts as Nothing, so code reading IR_Data must assign or check each one
    ''' before using its members.
    ''' </summary>
    Friend Class IR_Data
#Region "Fields"
        Public ID As Integer
        Public ZWCompany As IR_ZWCompany = Nothing
        Public Manufacturer As IR_Manufacturer = Nothing
        Public Region As IR_Region = Nothing
        Public ZWProduct As IR_ZWProduct = Nothing
        Public IRDevice As IR_Device = Nothing
        Public IRCodes As IR_Codes = Nothing
#End Region
    End Class
End Module
