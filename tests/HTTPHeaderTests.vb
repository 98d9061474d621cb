''' <summary>
''' Checks how HTTPHeader splits a request, given as text or as UTF-8 bytes, into header fields,
''' Method, the invoice Action and the body. Every request comes from Request, sharing one request
''' line and Host header, and Method is expected to be that line, "1" or "-1".
''' </summary>
Public Class HTTPHeaderTests

    Private Const RequestLine As String = "POST /api/invoices/approve HTTP/1.1"

    Private Shared Function Request(ByVal headers As String, ByVal body As String) As String
        ' Callers pass header lines ending in CRLF, or none, so this extra CRLF makes the blank
        ' line before the body.
        Return RequestLine & vbCrLf & "Host: billing.test" & vbCrLf & headers & vbCrLf & body
    End Function

    <Fact>
    Public Sub ParsesRequestText()
        Dim body As String = "{""id"":42}"
        Dim header As New HTTPHeader(Request("Content-Type: application/json" & vbCrLf & "Content-Length: 9" & vbCrLf & "Action: reject" & vbCrLf, body))

        Assert.Equal("billing.test", header.HTTPField(HTTPHeaderField.Host))
        Assert.Equal("application/json", header.HTTPField(HTTPHeaderField.Content_Type))
        Assert.Equal("9", header.HTTPField(HTTPHeaderField.Content_Length))
        Assert.Equal(RequestLine, header.Method)
        Assert.Equal(body, header.StringData)
        Assert.Equal(System.Text.Encoding.UTF8.GetBytes(body), header.Data)
        ' Expected from the path, approve, not from the Action: reject header line.
        Assert.Equal("approve", header.HTTPField(HTTPHeaderField.Action))
    End Sub

    <Fact>
    Public Sub ParsesRequestBytes()
        Dim header As New HTTPHeader(System.Text.Encoding.UTF8.GetBytes(Request("User-Agent: till/2" & vbCrLf, "amount=5")))

        Assert.Equal("billing.test", header.HTTPField(HTTPHeaderField.Host))
        Assert.Equal("till/2", header.HTTPField(HTTPHeaderField.User_Agent))
        Assert.Equal("", header.HTTPField(HTTPHeaderField.Cookie))
        Assert.Equal(System.Text.Encoding.UTF8.GetBytes("amount=5"), header.Data)
    End Sub

    <Theory>
    <InlineData("{""id"":42}", RequestLine)>
    <InlineData("{""id"":}", "1")>
    <InlineData("id=42", "-1")>
    Public Sub ShortBodyIsJudgedByItsJson(ByVal body As String, ByVal method As String)
        Dim header As New HTTPHeader(Request("Content-Length: 100" & vbCrLf, body))

        Assert.Equal(method, header.Method)
        Assert.Equal("billing.test", header.HTTPField(HTTPHeaderField.Host))
    End Sub

    <Theory>
    <InlineData(1023, False, RequestLine, "approve")>
    <InlineData(1024, False, "-1", "")>
    <InlineData(1024, True, RequestLine, "approve")>
    Public Sub BodyWithoutLengthIsJudgedFrom1024Bytes(ByVal size As Integer, ByVal json As Boolean, ByVal method As String, ByVal action As String)
        ' The JSON wrapper adds 11 characters, so for size 1024 it holds 1013 x's and the body is
        ' exactly size bytes.
        Dim body As String = If(json, "{""note"":""" & New String("x"c, size - 11) & """}", New String("x"c, size))
        Dim header As New HTTPHeader(Request("", body))

        Assert.Equal(size, header.Data.Length)
        Assert.Equal(method, header.Method)
        ' At 1023 bytes plain text is accepted; at 1024 only JSON is, otherwise Method is "-1" and
        ' Action empty.
        Assert.Equal(action, header.HTTPField(HTTPHeaderField.Action))
    End Sub

    <Fact>
    Public Sub LongBytesSplitOffTheirBody()
        Dim body As String = New String("x"c, 1460)
        Dim header As New HTTPHeader(System.Text.Encoding.UTF8.GetBytes(Request("Cookie: s=1" & vbCrLf, body)))

        Assert.Equal("s=1", header.HTTPField(HTTPHeaderField.Cookie))
        Assert.Equal(System.Text.Encoding.UTF8.GetBytes(body), header.Data)
    End Sub

    <Fact>
    Public Sub RequestWithoutBlankLineThrowsAsTextAndIsAllHeaderAsBytes()
        Dim text As String = RequestLine & vbCrLf & "Host: billing.test"

        ' With no blank line the text form is expected to throw, while the byte form reads it all
        ' as header.
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() New HTTPHeader(text))
        Assert.Equal("billing.test", New HTTPHeader(System.Text.Encoding.UTF8.GetBytes(text)).HTTPField(HTTPHeaderField.Host))
    End Sub

End Class
