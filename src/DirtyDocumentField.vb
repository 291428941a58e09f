''' <summary>
''' Holds one named field with its converted data type and a list of string values. SingleValue
''' reads that list, and ConvertDataType only returns a type for a one-letter code without storing
''' it, so a caller must assign the result to DataType itself.
''' </summary>
Public Class DirtyDocumentField
    Private _fieldName As String
    Private _dataType As ConvertedDataType
    Private _values As New List(Of String)

    Property FieldName() As String
        Get
            Return _fieldName
        End Get
        Set(ByVal value As String)
            _fieldName = value
        End Set
    End Property

    Property DataType() As ConvertedDataType
        Get
            Return _dataType
        End Get
        Set(ByVal value As ConvertedDataType)
            _dataType = value
        End Set
    End Property

    Property Values() As List(Of String)
        Get
            Return _values
        End Get
        Set(ByVal value As List(Of String))
            _values = value
        End Set
    End Property

    Public ReadOnly Property SingleValue() As String
        Get
            ' With zero or two or more values the result is an empty string, so an empty single
            ' value looks the same as several values.
            If _values.Count = 1 Then
                Return _values(0)
            End If
            Return String.Empty
        End Get
    End Property

    Public Function ConvertDataType(ByVal dataType As String) As ConvertedDataType
        Select Case dataType
            Case "s"
                Return ConvertedDataType.String
            Case "n"
                Return ConvertedDataType.Numeric
            Case "d"
                Return ConvertedDataType.Date
            Case "x"
                Return ConvertedDataType.Null
        End Select

        ' Any code outside the four cases, such as "t" or an empty string, falls back to String.
        Return ConvertedDataType.String
    End Function

End Class
