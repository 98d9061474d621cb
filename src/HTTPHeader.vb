' Parses a raw HTTP request into a request line, header values, body bytes and body text. The
' string constructor splits the request at the first blank line. It reads Content-Length and
' judges the body complete either by byte count or by a JSON check through Newtonsoft. It then
' fills the header slots and takes the path segment after "invoices/" as Action. The byte
' constructor decodes the request as UTF-8 and only splits and parses headers, swallowing any
' exception. HTTPHeaderParse writes one slot per HTTPHeaderField value, so the slots array must
' cover every enum value.
Imports Newtonsoft.Json

Public Class HTTPHeader

    ''' <summary>
    ''' Holds 54 slots (0 to 53), indexed by HTTPHeaderField values, so every enum value must stay
    ''' below 54.
    ''' </summary>
    Dim m_StrHTTPField(53) As String
    Property HTTPField As String()
        Get
            Return m_StrHTTPField
        End Get
        Set(ByVal value As String())
            m_StrHTTPField = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as a 44096-byte buffer; the constructors replace it with the body bytes once a blank
    ''' line is found.
    ''' </summary>
    Dim m_byteData(44095) As Byte
    Property Data As Byte()
        Get
            Return m_byteData
        End Get
        Set(ByVal value As Byte())
            m_byteData = value
        End Set
    End Property

    Dim m_StringData As String = ""
    Property StringData As String
        Get
            Return m_StringData
        End Get
        Set(ByVal value As String)
            m_StringData = value
        End Set
    End Property

    Dim m_RequestID As String = ""
    Dim m_PAC As String = ""
    Dim m_Method As String = ""
    Property Method As String
        Get
            Return m_Method
        End Get
        Set(ByVal value As String)
            m_Method = value
        End Set
    End Property

    Dim encoding As New System.Text.UTF8Encoding()

    Private Sub New() 'default constructor (for serialize)

    End Sub

    ''' <summary>
    ''' Any exception below is passed on to the caller.
    ''' </summary>
    Sub New(ByVal HTTPRequest As String)
        Try

            'ensure body complete
            Dim contentfound As Boolean = False
            Dim Completed As Boolean = False
            Dim indexofLastHearder As Integer
            Dim totallength As Integer
            For i = 0 To HTTPRequest.Split(vbCr).Length - 1
                If HTTPRequest.Split(vbCr)(i).ToLower().Contains("content-length") Then
                    Dim lengthLine As String = HTTPRequest.Split(vbCr)(i)
                    ' The trimmed text after the colon converts implicitly to Integer, so
                    ' "Content-Length: 27" gives 27; non-numeric text throws to the caller.
                    totallength = lengthLine.Substring(lengthLine.IndexOf(":") + 1).Trim()
                    contentfound = True
                    Exit For
                End If
            Next

            Dim rawdataString As String = ""
            Dim receivedbodylength As Integer = 0
            Dim strHeader As String
            Dim NotValidJson As Boolean = False
            Dim headerLength As Integer
            If contentfound = True Then

                ' If there is no blank line, IndexOf gives -1 and Substring throws, and the
                ' exception reaches the caller; the body starts four characters later, past
                ' CRLFCRLF.
                headerLength = HTTPRequest.IndexOf(vbCrLf & vbCrLf)
                strHeader = HTTPRequest.Substring(0, headerLength)
                Data = encoding.GetBytes(HTTPRequest.Substring(headerLength + 4))
                StringData = System.Text.Encoding.UTF8.GetString(Data).Trim
                ' Splitting on CR alone leaves the first line whole, for example "POST
                ' /invoices/pay HTTP/1.1".
                Method = HTTPRequest.Split(vbCr)(0)
                If Method.Contains("/pin") Then
                    If StringData.Length = 4 Then
                    Else
                    End If
                End If
                ' This compares the body's byte count against the declared length.
                If Data.Length >= totallength Then
                    Completed = True
                Else
                    ' A short body still counts as complete if it parses as JSON; otherwise Method
                    ' becomes "1" or "-1", which stops the Action extraction below.
                    Dim isjson = IsValidJson(StringData)

                    If isjson = "0" Then
                        Completed = True
                    Else
                        Method = isjson
                    End If
                End If
            Else
                headerLength = HTTPRequest.IndexOf(vbCrLf & vbCrLf)
                strHeader = HTTPRequest.Substring(0, headerLength)
                Data = encoding.GetBytes(HTTPRequest.Substring(headerLength + 4))
                StringData = System.Text.Encoding.UTF8.GetString(Data)
                Method = HTTPRequest.Split(vbCr)(0)
                ' This keeps text from the first "{", if there is one.
                If StringData.Contains("HTTP/1.1") AndAlso StringData.Contains("{") Then
                    StringData = StringData.Substring(StringData.IndexOf("{"))
                End If

                ' Without Content-Length, bodies under 1024 bytes skip the JSON check entirely.
                If Data.Length < 1024 Then
                Else
                    Dim isjson = IsValidJson(StringData)

                    If isjson = "0" Then
                        Completed = True
                    Else
                        Method = isjson
                    End If
                End If

            End If

            ' This repeats the trim for both branches, so the Content-Length path also drops text
            ' before the first "{".
            If StringData.Contains("HTTP/1.1") AndAlso StringData.Contains("{") Then
                StringData = StringData.Substring(StringData.IndexOf("{"))
            End If

            indexofLastHearder = 225

            HTTPHeaderParse(strHeader)
            If Method.Contains("invoices/") Then

                ' For "POST /invoices/pay HTTP/1.1", the text 9 characters past "invoices/" is
                ' "pay HTTP/1.1", and its first word is "pay". This runs after HTTPHeaderParse and
                ' overwrites any Action header value.
                m_StrHTTPField(HTTPHeaderField.Action) = Method.Substring(Method.IndexOf("invoices/") + 9).Split(" ")(0)
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Sub New(ByVal ByteHTTPRequest As Byte())
        ' The request is decoded as UTF-8 before splitting, so Data is re-encoded from that text.
        Dim HTTPRequest As String = encoding.GetString(ByteHTTPRequest)
        Try
            Dim strHeader As String
            ' Without a blank line, the whole request is parsed as header and Data is left
            ' unchanged.
            If HTTPRequest.Contains(vbCrLf & vbCrLf) Then
                Dim headerLength As Integer = HTTPRequest.IndexOf(vbCrLf & vbCrLf)
                strHeader = HTTPRequest.Substring(0, headerLength)
                Data = encoding.GetBytes(HTTPRequest.Substring(headerLength + 4))
            Else
                strHeader = HTTPRequest
            End If

            HTTPHeaderParse(strHeader)
        Catch ex As Exception
        End Try

    End Sub

    Private Sub HTTPHeaderParse(ByVal Header As String)

        For Each HeaderField As HTTPHeaderField In [Enum].GetValues(GetType(HTTPHeaderField))
            ' Action becomes "\naction:". The leading LF keeps the request line from matching;
            ' spaces after the colon are trimmed from the value.
            Dim hf As String = vbLf & HeaderField.ToString.ToLower.Replace("_"c, "-"c) & ":"
            ' Lowering the header makes the match case-insensitive, and only the first occurrence
            ' is used.
            Dim hfIndex As Integer = Header.ToLower.IndexOf(hf)
            If hfIndex = -1 Then
                m_StrHTTPField(HeaderField) = ""
            Else
                Dim strsub As String = Header.Substring(hfIndex + hf.Length)
                hfIndex = strsub.IndexOf(vbCrLf)
                ' The last header line has no trailing CRLF because the header was cut before the
                ' blank line, so the rest of the text is taken.
                If hfIndex = -1 Then
                    m_StrHTTPField(HeaderField) = strsub.Trim()
                Else
                    m_StrHTTPField(HeaderField) = strsub.Substring(0, hfIndex).Trim()
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Returns "0" when the text parses, and "1" when it is wrapped in {} or [] but fails to parse.
    ''' Empty or unwrapped text gives "-1", so "[1,2" gives "-1" and "{"a":}" gives "1".
    ''' </summary>
    Private Function IsValidJson(ByVal strInput As String) As String
        If String.IsNullOrWhiteSpace(strInput) Then Return "-1"
        strInput = strInput.Trim()
        Dim flag As Integer = 0

        If strInput.StartsWith("{") AndAlso strInput.EndsWith("}") Then
            flag = 1
        ElseIf strInput.StartsWith("[") AndAlso strInput.EndsWith("]") Then
            flag = 1
        End If

        ' The Integer flag converts implicitly to Boolean, and any nonzero value counts as true.
        If flag Then
            Try
                Newtonsoft.Json.Linq.JToken.Parse(strInput)
                Return "0"
            Catch ex As Newtonsoft.Json.JsonReaderException
                Console.WriteLine(ex.Message)
                Return "1"
            Catch ex As Exception
                Console.WriteLine(ex.ToString())
                Return "1"
            End Try
        Else
            Return "-1"
        End If

    End Function

End Class
