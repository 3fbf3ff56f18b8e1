' Stand-in for the maker's TORTERIO.BLL assembly (not served): the members that the library
' calls. Mails go into T_PM_EMAIL and T_PM_EMAIL_PARAM of the schema; the property and object
' descriptions come from the stand-in tables T_FM_LIEGENSCHAFT and T_FM_OBJEKT (stubs/standin.sql).
Imports System.Globalization
Imports TORTERIO.XMLStructure

Namespace TORTERIO.BLL

    Public Class FMCommon
        Private Const X14Format As String = "yyyyMMddHHmmss"

        Public Shared Function FromX14Date(ByVal x14 As String) As Date
            Return Date.ParseExact(x14, X14Format, CultureInfo.InvariantCulture)
        End Function

        Public Shared Function ToX14Date(ByVal value As Date) As String
            Return value.ToString(X14Format, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Stores one mail and returns its ID.</summary>
        Public Shared Function InsertMail(ByVal ds As TORTERIODataSource, ByVal EventRowId As Integer, ByVal EventId As String, ByVal WFId As String,
                                          ByVal EmailTo As String, ByVal EmailCC As String, ByVal EmailBCC As String, ByVal EmailFrom As String,
                                          ByVal EmailReply As String, ByVal Subject As String, ByVal Template As String,
                                          ByVal SMTPServer As String, ByVal SMTPPort As Integer, ByVal SendMail As Boolean) As Integer
            Dim sql As String = "INSERT INTO T_PM_EMAIL (EventRowId,EventId,WFId,EMailTo,EMailCC,EMailBCC,EMailFrom,EMailReply,Subject,Template,SMTPServer,SMTPPort,sendMail) " &
                                "VALUES (@eventrowid,@eventid,@wfid,@to,@cc,@bcc,@from,@reply,@subject,@template,@smtpserver,@smtpport,@sendmail) RETURNING ID"
            Return CInt(ds.RunQuery(sql, ds.GetNewParameter("@eventrowid", EventRowId), ds.GetNewParameter("@eventid", EventId),
                                    ds.GetNewParameter("@wfid", WFId), ds.GetNewParameter("@to", EmailTo), ds.GetNewParameter("@cc", EmailCC),
                                    ds.GetNewParameter("@bcc", EmailBCC), ds.GetNewParameter("@from", EmailFrom), ds.GetNewParameter("@reply", EmailReply),
                                    ds.GetNewParameter("@subject", Subject), ds.GetNewParameter("@template", Template),
                                    ds.GetNewParameter("@smtpserver", SMTPServer), ds.GetNewParameter("@smtpport", SMTPPort),
                                    ds.GetNewParameter("@sendmail", SendMail)).Rows(0)(0))
        End Function

        Public Shared Sub InsertMailParam(ByVal ds As TORTERIODataSource, ByVal MailId As Integer, ByVal Name As String, ByVal Value As String)
            ds.ExcecuteNonQuery("INSERT INTO T_PM_EMAIL_PARAM (EmailRowId,Name,Value) VALUES (@mailid,@name,@value)",
                                {ds.GetNewParameter("@mailid", MailId), ds.GetNewParameter("@name", Name), ds.GetNewParameter("@value", Value)})
        End Sub

        Public Shared Function EmailExists(ByVal ds As TORTERIODataSource, ByVal EventId As String) As Boolean
            Return ds.RunQuery("SELECT ID FROM T_PM_EMAIL WHERE EventId=@eventid", ds.GetNewParameter("@eventid", EventId)).Rows.Count > 0
        End Function
    End Class

    Public Class FMLiegenschaftsLayer
        ''' <summary>The description of the property; the two flags, False at every call, are not read.</summary>
        Public Shared Function GetLiegDaten(ByVal ds As TORTERIODataSource, ByVal LiegId As String, ByVal Flag1 As Boolean, ByVal Flag2 As Boolean) As String
            Return Description(ds, "SELECT Bezeichnung FROM T_FM_LIEGENSCHAFT WHERE LiegId=@id", LiegId)
        End Function

        Friend Shared Function Description(ByVal ds As TORTERIODataSource, ByVal sql As String, ByVal Id As String) As String
            Dim dt As DataTable = ds.RunQuery(sql, ds.GetNewParameter("@id", Id))
            If dt.Rows.Count = 0 Then Return String.Empty
            Return dt.Rows(0)(0).ToString()
        End Function
    End Class

    Public Class FMObjektLayer
        ''' <summary>The description of the object "LiegId-ObjektId"; the flag, False at every call, is not read.</summary>
        Public Shared Function GetObjektDaten(ByVal ds As TORTERIODataSource, ByVal ObjektKey As String, ByVal Flag As Boolean) As String
            Return FMLiegenschaftsLayer.Description(ds, "SELECT Bezeichnung FROM T_FM_OBJEKT WHERE ObjektKey=@id", ObjektKey)
        End Function
    End Class

    ''' <summary>The error that an error event carries as its parameter.</summary>
    <Serializable()>
    Public Class PMError
        Public Property ErrorType As String
        Public Property ErrorText As String
        Public Property RKVId As String
        Public Property Bereich As String
        Public Property SubBereich As String

        Public Sub New()
        End Sub

        Public Sub New(ByVal ErrorType As String, ByVal ErrorText As String, ByVal RKVId As String, ByVal Bereich As String, ByVal SubBereich As String)
            Me.ErrorType = ErrorType
            Me.ErrorText = ErrorText
            Me.RKVId = RKVId
            Me.Bereich = Bereich
            Me.SubBereich = SubBereich
        End Sub
    End Class

End Namespace

Namespace TORTERIO.BLL.Attributes

    ''' <summary>Marks the property that holds a property's id (Liegenschaft).</summary>
    <AttributeUsage(AttributeTargets.Property)>
    Public Class LiegIdAttribute
        Inherits Attribute
    End Class

    ''' <summary>Marks the property that holds an object's id.</summary>
    <AttributeUsage(AttributeTargets.Property)>
    Public Class ObjektIdAttribute
        Inherits Attribute
    End Class

    ''' <summary>Marks the property that holds a record's rkvid.</summary>
    <AttributeUsage(AttributeTargets.Property)>
    Public Class RKVIdAttribute
        Inherits Attribute
    End Class

End Namespace
