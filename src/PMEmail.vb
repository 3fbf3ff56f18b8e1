' Queues an outgoing mail for a workflow event. It validates and normalizes the recipient lists,
' looks up the event row, and stores a mail record plus its named parameters through FMCommon.
' CreateEmail handles either a plain text body or a template file. For templates it fills
' parameters from three sources in a fixed order: TagData, then property data found by reflection
' on ParamObject through GetSpecialInfoFromProperties, then ParamCollection. The first source to
' supply a name wins. Failures are logged through the shared logger rather than thrown.
Imports System.IO
Imports System.Reflection
Imports TORTERIO.BLL
Imports TORTERIO.XMLStructure

Public Class PMEMail

    ''' <summary>
    ''' Used to join the recipient list, and also trimmed and de-duplicated afterwards; the
    ''' semicolons in the EmailTo input are replaced by this comma.
    ''' </summary>
    Private Const MailSeperator As String = ","
    ''' <summary>
    ''' Log4Net Logger
    ''' </summary>
    Friend Shared Log As log4net.ILog = log4net.LogManager.GetLogger(GetType(PMEMail))

#Region "Public methods"
    ''' <summary>
    ''' Results go only to the data source. Nothing is returned, and the whole body sits in one Try,
    ''' so the ArgumentExceptions below, a non-numeric SMTPPort and any lookup failure are logged at
    ''' the end instead of reaching the caller. Exactly one of Text and Template must be non-empty;
    ''' with both set or both empty no mail is stored.
    ''' </summary>
    Public Shared Sub CreateEmail(ByVal ds As TORTERIODataSource, _
                                    ByVal EmailTo As String, _
                                    ByVal EmailCC As String, _
                                    ByVal EmailBCC As String, _
                                    ByVal EmailFrom As String, _
                                    ByVal SMTPServer As String, _
                                    ByVal SMTPPort As String, _
                                    ByVal SMTPUser As String, _
                                    ByVal SMTPPass As String, _
                                    ByVal ParamCollection As Specialized.NameValueCollection, _
                                    ByVal ParamObject As Object, _
                                    ByVal TagData As Specialized.NameValueCollection, _
                                    ByVal RealEventID As String, _
                                    ByVal EventID As String, _
                                    ByVal SendMail As Boolean, _
                                    ByVal Betreff As String, _
                                    ByVal Template As String, _
                                    ByVal Text As String)

        Try
            ' The uid and eventid set below overwrite any caller values under those keys, and a
            ' collection passed in is changed in place.
            If TagData Is Nothing Then
                TagData = New Specialized.NameValueCollection
            End If

            TagData("uid") = Guid.NewGuid.ToString()
            TagData("eventid") = EventID

            'Zunächst die EmailTos zusammenbauen und Trennzeichen beachten
            If EmailTo <> String.Empty Then
                ' Example: "a@x;b@y;;a@x" splits to a@x, b@y, a@x (the empty entry is dropped),
                ' Distinct keeps a@x and b@y, and Join gives "a@x,b@y". Only EmailTo is split this
                ' way; CC and BCC are used as passed.
                Dim MailToArray As String() = EmailTo.Split(";".ToCharArray, StringSplitOptions.RemoveEmptyEntries)

                If MailToArray.Length > 0 Then
                    EmailTo = Join(MailToArray.Distinct.ToArray, MailSeperator).TrimEnd(MailSeperator)
                End If
            End If

            ' With no direct recipient, CC and BCC become the To list. For example, CC "c@x" with
            ' an empty BCC gives "c@x,", which is trimmed to "c@x".
            If EmailTo = String.Empty AndAlso (EmailCC <> String.Empty OrElse EmailBCC <> String.Empty) Then
                EmailTo = EmailCC & "," & EmailBCC

                EmailTo = EmailTo.TrimStart(MailSeperator).TrimEnd(MailSeperator)
            End If

            ' "a,,,b" becomes "a,,b" on the first pass and "a,b" on the second, so the loop
            ' repeats until no double comma remains.
            Do While EmailTo.Contains(MailSeperator & MailSeperator)
                EmailTo = EmailTo.Replace(MailSeperator & MailSeperator, MailSeperator)
            Loop

            EmailTo = EmailTo.Trim(MailSeperator)

            ' These checks run after normalization. For example, EmailTo ",," with no CC or BCC
            ' trims to empty and fails here.
            If EmailTo = String.Empty Then Throw New ArgumentException("Die EMail Adresse darf nicht leer sein.")
            If EmailFrom = String.Empty Then Throw New ArgumentException("Die Absenderadresse darf nicht leer sein.")
            If SMTPServer = String.Empty Then Throw New ArgumentException("Der SMTP Server darf nicht leer sein.")
            If SMTPPort = String.Empty Then Throw New ArgumentException("Der SMTP Port darf nicht leer sein.")

            Log.Info(String.Format("Mail Adresses Result: {0}, MailCC: {1}, MailBCC: {2}", EmailTo, EmailCC, EmailBCC))

            ' On the text path the body is stored as the single parameter "text" with an empty
            ' template; TagData, ParamObject and ParamCollection are not used.
            If Text <> String.Empty AndAlso Template = String.Empty Then
                ' The row is looked up by RealEventID, while EventID is what gets stored with the
                ' mail. If no row is found, nothing is stored and nothing is logged.
                Dim dr As DataRow = PMClient.GetEventRow(ds, RealEventID)
                If dr IsNot Nothing Then
                    Dim NewMailId As Integer = FMCommon.InsertMail(ds, _
                                                                    CType(dr("ID"), Integer), _
                                                                    EventID, _
                                                                    dr("WFId").ToString, _
                                                                    EmailTo, _
                                                                    EmailCC, _
                                                                    EmailBCC, _
                                                                    EmailFrom, _
                                                                    String.Empty, _
                                                                    Betreff, _
                                                                    String.Empty, _
                                                                    SMTPServer, _
                                                                    CType(SMTPPort, Integer), _
                                                                    SendMail)


                    FMCommon.InsertMailParam(ds, NewMailId, "text", Text)
                End If
            ElseIf Template <> String.Empty AndAlso Text = String.Empty Then

                ' A template path with no colon that does not start with a UNC prefix is taken as
                ' relative to the application base directory. For example, "Templates\a.htm"
                ' resolves under BaseDirectory.
                If Not Template.Contains(":") AndAlso Not Template.StartsWith("\\") Then
                    Template = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Template)
                End If

                Dim dr As DataRow = PMClient.GetEventRow(ds, RealEventID)
                If dr IsNot Nothing Then
                    Dim NewMailId As Integer = FMCommon.InsertMail(ds, _
                                                CType(dr("ID"), Integer), _
                                                EventID, _
                                                dr("WFId").ToString, _
                                                EmailTo, _
                                                EmailCC, _
                                                EmailBCC, _
                                                EmailFrom, _
                                                String.Empty, _
                                                Betreff, _
                                                Template, _
                                                SMTPServer, _
                                                CType(SMTPPort, Integer), _
                                                SendMail)
                    ' Keys are compared lower-cased. Each name inserted is added to this list,
                    ' so a name goes in only once.
                    Dim alreadyFilled As New List(Of String)
                    If TagData IsNot Nothing Then
                        For Each item As String In TagData.Keys
                            ' Each tag is inserted in its own Try, so a failing value, such as one
                            ' that is Nothing, is logged and the remaining tags are still stored.
                            Try
                                If Not alreadyFilled.Contains(item.ToLower) Then
                                    ' Trimming commas and spaces removes empty ends of a
                                    ' comma-joined multi-value entry, e.g. ",x, " is stored as
                                    ' "x".
                                    FMCommon.InsertMailParam(ds, NewMailId, item, TagData(item).Trim(",", " "))
                                    alreadyFilled.Add(item.ToLower)
                                End If
                            Catch ex As Exception
                                Log.Error(ex.Message, ex)
                            End Try
                        Next
                    End If

                    If ParamObject IsNot Nothing Then
                        Dim LiegDaten As String = ""
                        Dim ObjektDaten As String = ""
                        Dim LiegID As String = ""
                        Dim ObjektID As String = ""
                        Dim RKVID As String = ""

                        GetSpecialInfoFromProperties(ParamObject, LiegID, ObjektID, RKVID)

                        ' Lookup failures are swallowed and leave the value empty, so the fallback
                        ' below applies. The object lookup needs both ids joined by a hyphen, e.g.
                        ' "123456" and "789" give "123456-789".
                        Try
                            If ds IsNot Nothing Then
                                If LiegID <> String.Empty Then
                                    LiegDaten = FMLiegenschaftsLayer.GetLiegDaten(ds, LiegID, False, False)
                                End If

                                If LiegID <> String.Empty AndAlso ObjektID <> String.Empty Then
                                    ObjektDaten = FMObjektLayer.GetObjektDaten(ds, LiegID & "-" & ObjektID, False)
                                End If
                            End If
                        Catch ex As Exception

                        End Try

                        ' A missing property description gets a German placeholder text, while a
                        ' missing object description is stored as an empty string.
                        If LiegDaten = String.Empty Then
                            LiegDaten = "keine Liegenschaftsinformationen vorhanden!"
                        End If
                        If ObjektDaten = String.Empty Then
                            ObjektDaten = ""
                        End If

                        If Not alreadyFilled.Contains("liegbez") Then
                            FMCommon.InsertMailParam(ds, NewMailId, "liegbez", LiegDaten)
                            alreadyFilled.Add("liegbez")
                        End If

                        If Not alreadyFilled.Contains("objbez") Then
                            FMCommon.InsertMailParam(ds, NewMailId, "objbez", ObjektDaten)
                            alreadyFilled.Add("objbez")
                        End If
                    End If

                    ' Caller parameters come last, so they only add names not already supplied;
                    ' their values are stored untrimmed.
                    If ParamCollection IsNot Nothing Then
                        For Each item As String In ParamCollection.Keys
                            If Not alreadyFilled.Contains(item.ToLower) Then
                                FMCommon.InsertMailParam(ds, NewMailId, item, ParamCollection(item))
                                alreadyFilled.Add(item.ToLower)
                            End If
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            Log.Error("Error while creating mail.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Scans the public instance properties of Param, including inherited attributes, and writes
    ''' matches into the ByRef arguments, which the caller passes in empty. GetProperties has no
    ''' guaranteed order, so which property wins when several match is not fixed.
    ''' </summary>
    Private Shared Sub GetSpecialInfoFromProperties(ByVal Param As Object, ByRef LiegId As String, ByRef ObjektId As String, ByRef RKVId As String)
        Try
            For Each prop As PropertyInfo In Param.GetType.GetProperties(BindingFlags.Instance Or BindingFlags.Public)
                Dim attributes() As Object = prop.GetCustomAttributes(True)
                If attributes.Length > 0 Then
                    For Each Attribute As Object In attributes
                        If TypeOf Attribute Is BLL.Attributes.LiegIdAttribute Then
                            ' A LiegId attribute fills LiegId only while it is still empty, and
                            ' only with a value without a hyphen. A Nothing value raises here, and
                            ' the outer Try then ends the scan, keeping only what was found
                            ' before.
                            If Not CType(prop.GetValue(Param, Nothing), String).Contains("-") AndAlso LiegId = String.Empty Then
                                LiegId = CType(prop.GetValue(Param, Nothing), String)
                            End If
                        ElseIf TypeOf Attribute Is BLL.Attributes.ObjektIdAttribute Then
                            ObjektId = CType(prop.GetValue(Param, Nothing), String)
                        ElseIf TypeOf Attribute Is BLL.Attributes.RKVIdAttribute Then
                            RKVId = CType(prop.GetValue(Param, Nothing), String)
                            ' An RKVId not starting with "ABM" overrides LiegId with its first six
                            ' characters. If it is at least ten characters long, it also sets
                            ' ObjektId to the characters at index 7 to 9, skipping index 6.
                            ' Example: "123456-789" gives "123456" and "789".
                            If RKVId <> String.Empty AndAlso RKVId.Length >= 6 AndAlso Not RKVId.StartsWith("ABM") Then LiegId = RKVId.Substring(0, 6)
                            If RKVId <> String.Empty AndAlso RKVId.Length >= 10 AndAlso Not RKVId.StartsWith("ABM") Then ObjektId = RKVId.Substring(7, 3)
                        End If
                    Next
                End If
            Next

        Catch ex As Exception
        End Try
    End Sub

    Public Shared Function EmailExists(ByVal ds As TORTERIODataSource, ByVal EventID As String) As Boolean
        Return FMCommon.EmailExists(ds, EventID)
    End Function
#End Region
End Class
