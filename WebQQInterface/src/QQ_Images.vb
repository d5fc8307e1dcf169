''' <summary>
''' Plain data holders for a web QQ session: friend categories, groups, received messages and
''' profile info. QQ_Friend_List owns a list of categories, each mapping friend id to name, and its
''' lookups walk the categories in list order. QQ_Group_List wraps a group array and finds a group
''' by Gid. A QQ_Message keeps its content parts and the client it arrived at, so a
''' QQ_Message_Sender built from it can reply through that client.
''' </summary>
Public Class QQ_Friend_Categorie
    Public Friends As IDictionary(Of String, String)
    Public Name As String
    Public Index As String
    Public Sort As String
    Public Sub New()
        Friends = New Dictionary(Of String, String)
    End Sub
End Class

Public Class QQ_Friend_List

    Public Catagories As List(Of QQ_Friend_Categorie)

    Public _str As String

    ''' <summary>
    ''' Returns the name from the first category holding the id, in list order; an unknown id gives
    ''' an empty string, not Nothing.
    ''' </summary>
    Public Function Get_Name_From_Id(ByVal Id As String) As String
        For Each Group As QQ_Friend_Categorie In Catagories.ToArray
            If Group.Friends.ContainsKey(Id) Then
                Return Group.Friends(Id)
            End If
        Next
        Return ""
    End Function
    Public Function Get_All_Friends() As IDictionary(Of String, String)

        Dim Rtn As New Dictionary(Of String, String)

        ' Dictionary.Add throws if the same id sits in two categories, so ids must be unique
        ' across the whole list.
        For Each Group As QQ_Friend_Categorie In Catagories.ToArray
            For Each ID As String In Group.Friends.Keys
                Rtn.Add(ID, Group.Friends(ID))
            Next
        Next

        Return Rtn

    End Function

    ''' <summary>
    ''' Unlike Get_All_Friends, duplicate ids are kept; order is category order, then each
    ''' category's key order.
    ''' </summary>
    Public Function Get_Uid_List() As String()

        Dim Rtn As New List(Of String)

        For Each Group As QQ_Friend_Categorie In Catagories.ToArray
            For Each ID As String In Group.Friends.Keys
                Rtn.Add(ID)
            Next
        Next

        Return Rtn.ToArray

    End Function

    Public Sub New()
        Catagories = New List(Of QQ_Friend_Categorie)
    End Sub
End Class

Public Class QQ_Group_List

    ''' <summary>
    ''' Hands out the array given to the constructor, so changes made through it are seen by the
    ''' indexer.
    ''' </summary>
    Public ReadOnly Property Items As QQ_Group()
        Get
            Return QQ_Groups
        End Get
    End Property

    Private QQ_Groups() As QQ_Group

    ''' <summary>
    ''' Linear search by Gid returning the first match, or Nothing when no group has that Gid.
    ''' </summary>
    Default Public ReadOnly Property Item(Gid As String) As QQ_Group
        Get
            For Each Group As QQ_Group In QQ_Groups
                If Group.Gid = Gid Then
                    Return Group
                End If
            Next
            Return Nothing
        End Get
    End Property

    Public Sub New(ByVal _QQ_Groups() As QQ_Group)
        QQ_Groups = _QQ_Groups
    End Sub

End Class

Public Class QQ_Group
    Public Name As String
    Public Gid As String
    Public GCode As String

    Public Sub New(ByVal _Name As String, ByVal _Gid As String, ByVal _GCode As String)
        Name = _Name
        Gid = _Gid
        GCode = _GCode
    End Sub
End Class

Public Class QQ_Message

    Public msg_id As String

    Public from_uin As String

    Public to_uin As String

    Public msg_id2 As String

    Public msg_type As String

    Public reply_ip As String

    Public Property From_Group As Boolean

    Public time As String

    Public group_code As String

    Public send_uin As String

    Public seq As String

    Public info_seq As String

    ''' <summary>
    ''' Contents and Font start as fresh instances, so a new message never has them as Nothing.
    ''' </summary>
    Public Contents As New List(Of QQ_Message_Content)

    Public Font As New QQ_Font

    ''' <summary>
    ''' The client the message arrived at, which a QQ_Message_Sender built from it replies through.
    ''' </summary>
    Public Client As WebQQ_Client

    ''' <summary>
    ''' Joins the values of Text parts in order and skips every other content type; with no text
    ''' parts the result is an empty string.
    ''' </summary>
    Public Function GetString() As String

        Dim Rtn As String = ""

        For Each Item As QQ_Message_Content In Contents.ToArray

            If Item.Type = Content_Type.Text Then
                Rtn &= Item.Value
            End If

        Next

        Return Rtn

    End Function

    Public ReadOnly Property Sender As String
        Get
            Return from_uin
        End Get
    End Property

End Class

Public Structure QQ_Message_Content

    Public Type As Content_Type

    Public Value As String

    ''' <summary>
    ''' Type defaults to Text, the only kind GetString includes.
    ''' </summary>
    Public Sub New(ByVal _Value As String, Optional ByVal _Type As Content_Type = Content_Type.Text)
        Value = _Value
        Type = _Type
    End Sub

End Structure

Public Class QQ_Message_Sender

    Public Target As String
    Public IsGroup As Boolean

    Public Client As WebQQ_Client

    Public Sub New(ByVal _Client As WebQQ_Client, ByVal _Target As String, ByVal _IsGroup As Boolean)
        Target = _Target
        IsGroup = _IsGroup
        Client = _Client
    End Sub
    ''' <summary>
    ''' Reply settings come from the incoming message: its from_uin as target, its From_Group flag
    ''' and its client.
    ''' </summary>
    Public Sub New(ByVal Message As QQ_Message)
        Target = Message.from_uin
        IsGroup = Message.From_Group
        Client = Message.Client
    End Sub

    Public Sub Send(ByVal Message As String)
        ' Rnd returns a value from 0 up to but not including 1, so the last argument runs from
        ' 300000 to just under 800000; Rnd giving 0.5 yields 550000.
        Client.Send_Text_Message(Target, Message, IsGroup, 300000 + Rnd() * 500000)
    End Sub

End Class

Public Class QQ_Friend_Info
    Public Source As String
    Public Face As Integer
    Public Birthday As Date
    Public Occupation As String
    Public Phone As String
    Public Allow As Integer
    Public College As String
    Public Uin As Integer
    Public Constel As Integer
    Public Blood As Integer
    Public Homepage As String
    Public Stat As Integer
    Public Vip_info As Integer
    Public Country As String
    Public City As String
    Public Personal As String
    Public Nick As String
    Public Shengxiao As Integer
    Public Email As String
    Public Province As String
    Public Gender As String
    Public Mobile As String
End Class
