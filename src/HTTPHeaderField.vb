''' <summary>
''' The HTTP/1.1 request header fields that HTTPHeader reads, each spelled as its header with "-"
''' written "_", and Action, the invoice action taken from the request path.
''' </summary>
Public Enum HTTPHeaderField
    Accept
    Accept_Charset
    Accept_Encoding
    Accept_Language
    Authorization
    Cache_Control
    Connection
    Content_Encoding
    Content_Language
    Content_Length
    Content_Type
    Cookie
    [Date]
    Expect
    From
    Host
    If_Match
    If_Modified_Since
    If_None_Match
    If_Range
    If_Unmodified_Since
    Max_Forwards
    Origin
    Pragma
    Proxy_Authorization
    Range
    Referer
    TE
    Trailer
    Transfer_Encoding
    Upgrade
    User_Agent
    Via
    Action
End Enum
