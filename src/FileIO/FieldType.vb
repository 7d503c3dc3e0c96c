Namespace FileIO
    ''' <summary>
    ''' A CSV field type.
    ''' </summary>
    Public Enum FieldType

        ''' <summary>
        ''' Field is terminated by delimiters.
        ''' </summary>
        Delimited

        ''' <summary>
        ''' Field is fixed-width.
        ''' </summary>
        FixedWidth
    End Enum

End Namespace
