Public Class IsoLib
    ' Constructor

#Region "Declarations"
    ''' <summary>
    ''' Only shared members are used, so no instance can be created.
    ''' </summary>
    Private Sub New()
        ' Hide constructor
    End Sub
#End Region   ' Declarations

#Region "Public Functions"

    ' Extract ISO Tag string from idRef (left 3 characters)
    Public Shared Function isoTagFromIdRef(ByVal sIdRef As String) As String
        ' Input shorter than 3 characters, or Nothing, fails and is rethrown with the IdRef in the
        ' message; "pfd12" gives "PFD".
        Try
            Dim sRet As String = sIdRef.Substring(0, 3).ToUpper()
            Return sRet
        Catch ex As Exception
            Throw New Exception("'" & sIdRef & "' is not a valid IdRef.")
        End Try
    End Function


    ' Convert idRef trailing integer value to integer
    Public Shared Function isoIdFromIdRef(ByVal sIdRef As String) As Integer
        ' "PFD12" gives 12; a bare tag or a non-numeric tail throws.
        Dim sIdpart As String = sIdRef.Substring(3)
        Dim nRet As Integer = CInt(sIdpart)
        Return nRet
    End Function

    ''' <summary>
    ''' Some ISO TLG source modules/packages are strictly based on string lengths. Most modern technologies seems to imply
    '''   that we should/could use unicode String character-codes for Value strings and find the byte size, but most utilities
    '''   seem not to accept the Value string if it contains any unicode character-codes. Hence, for now this method will
    '''   determine the maximum allowed string length) of the Value string and will not allow/generate a value containing
    '''   any unicode byte-codes.
    ''' </summary>
    Public Shared Function TrimToIsoStringLength(ByVal value As String, Optional ByVal nMaxLength As Integer = 0) As String

        ' This is false only for Nothing, which returns an empty string.
        If TypeOf (value) Is String Then
            Dim sRet As String = ""

            If Not String.IsNullOrEmpty(value) Then
                sRet = value
            Else
                Return String.Empty
            End If


            ' A length of zero or less means no limit.
            If nMaxLength <= 0 Then
                Return sRet
            End If
            Dim nLen As Integer = sRet.Length
            ' Length counts UTF-16 characters, not bytes; "Field 12" with a limit of 5 gives
            ' "Field".
            If nLen > nMaxLength Then
                Return sRet.Substring(0, (nMaxLength))
            End If
            Return sRet
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Return dateTime as ISO 8601 timestring
    ''' </summary>
    ''' <param name="dDateTime"></param>
    ''' <returns>Iso timestring ie. yyyy-MM-ddTHH:mm:ss</returns>
    ''' <remarks>Uses the sortable format; independent of the current culture</remarks>
    Public Shared Function IsoDateTimeEncode(ByVal dDateTime As Date) As String
        Dim sRet As String
        ' The "s" format ignores Kind and appends no time zone offset.
        sRet = String.Format("{0:s}", dDateTime)
        Return sRet
    End Function


    ' previous GetIsoFieldName()
    ' Split string into Name and ID
    Public Shared Sub GetSplitFieldNameAndNumber(ByVal sSrcString As String, _
                                          ByRef fieldName As String, _
                                          ByRef fieldNumber As String)

        Try
            fieldName = String.Empty
            fieldNumber = String.Empty

            ' 0154 - Այգի 2
            Dim nIndex As Short = CShort(sSrcString.IndexOf("-"))
            ' With no dash, the whole string is the name and the number stays empty.
            If nIndex < 0 Then
                fieldName = sSrcString
                Exit Sub
            End If
            ' The name begins three characters after the dash ("0154-01 Name"), or two when a
            ' blank follows the dash ("0154 - Name"). If the dash is among the last characters,
            ' the name stays empty and the whole trimmed string becomes the number.
            Dim nNameOffset As Short = If(nIndex + 1 < sSrcString.Length AndAlso sSrcString(nIndex + 1) = " "c, 2S, 3S)
            If (nIndex + nNameOffset) <= sSrcString.Length Then
                fieldName = sSrcString.Substring(nIndex + nNameOffset)
                fieldName = fieldName.Trim()
            End If
            ' The number is everything before the name part, trimmed of separators, so a trailing
            ' " -" goes but "-01" stays.
            fieldNumber = sSrcString.Substring(0, sSrcString.Length - fieldName.Length)
            fieldNumber = fieldNumber.Trim().TrimEnd("-"c).TrimEnd()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

#End Region   ' Public Functions
End Class
