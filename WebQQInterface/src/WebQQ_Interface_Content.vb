' Declares the kinds of message content, and a font record whose style stays a raw JSON array.
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json

Public Enum Content_Type
    Text = 0
    Face = 1
    Picture = 2
    Unknown = 3
End Enum
Public Structure QQ_Font
    Public Name As String
    Public Size As String
    Public Color As String
    Public Style As JArray
End Structure
