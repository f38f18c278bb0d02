' Renders a work order as an HTML body from a line-based template, and computes the tax for a tax
' code as a string array with four rows. BuildEmailBody reads the work order and its task,
' equipment, site, signature, customer and company rows. It expands whole-line block markers into
' tables and note blocks, then replaces inline #TOKEN# markers with HTML-encoded values.
' CalcTaxAmts picks a tax path from Session("Platform"): CalcTaxAmtsCP walks authority rules,
' while CalcTaxAmtsPBS either delegates to CalcTaxPBS_OnlyPctA or calls CalcTaxPBS once per tier,
' and each call appends a column. The database methods read server, database names and credentials
' from the current HTTP session, so they need a live request.
Imports System.Data.SqlClient


''' <summary>
''' The module holds no state of its own. Each database method builds, opens and disposes its own
''' connections, so calls do not affect one another except through the session keys they read and
''' write.
''' </summary>
Public Module clsUtilities


    ''' <summary>
    ''' Walks strBodyLayoutText one line at a time. A line equal to a block marker (notes, parts,
    ''' labor, misc charges, totals, signature) is replaced by generated HTML, and any other line is
    ''' copied as it is. Afterwards every inline #TOKEN# in the whole result is replaced. bolEmail
    ''' chooses how the signature is embedded. dblTaxAmt and dblTotChgs are printed only by
    ''' #TOTALCHGS# and are not summed from the rows above them. The work order number is always
    ''' taken from Session("WO_NO").
    ''' </summary>
    Public Function BuildEmailBody(ByVal strBodyLayoutText As String, ByVal bolEmail As Boolean, ByVal dblTaxAmt As Double, ByVal dblTotChgs As Double) As String
        Dim sql_conn As SqlConnection
        Dim sql_conn_SV As SqlConnection
        Dim sqlcmd As String
        Dim sql_adapt As SqlDataAdapter
        Dim i As Integer
        Dim strTable As String
        ' bolTblCreated means the shared charges table header has been written. bolTblHasRows
        ' means a parts, labor, misc or totals marker has written into that table, so it must be
        ' closed with "</tbody> </table>" before unrelated content or at the end.
        Dim bolTblCreated As Boolean
        Dim bolTblHasRows As Boolean
        Dim sql_select As String
        Dim row As DataRow
        Dim strCust_No As String = ""
        Dim strCustNo As String = ""
        Dim strOpenDate As String = ""
        Dim strCustPONo As String = ""
        Dim strWrkRqstCont As String = ""
        Dim strWrkRqstPhn As String = ""
        Dim strSvcAdrLn1 As String = ""
        Dim strSvcAdrLn2 As String = ""
        Dim strSvcAdrLn3 As String = ""
        Dim strEqpmt_Task As String = ""
        Dim strEqpMod As String = ""
        Dim strEqpSerNo As String = ""
        Dim strSvcSiteNam As String = ""
        Dim strSvcSiteID As String = ""
        Dim strTermsCod As String = ""
        Dim strEqCls1 As String = ""
        Dim strEqCls2 As String = ""
        Dim strEqMrk As String = ""
        Dim strEqDesc1 As String = ""
        Dim strEqDesc2 As String = ""
        Dim strInstDt As String = ""
        Dim strEqLoc As String = ""
        Dim strImgFNam As String = ""
        Dim strImgCaption As String = ""
        Dim strCustName As String = ""
        Dim strCustAddr1 As String = ""
        Dim strCustAddr2 As String = ""
        Dim strCustCityStZip As String = ""
        Dim strCustContact1 As String = ""
        Dim strCustContact2 As String = ""
        Dim strCustPhone1 As String = ""
        Dim strCompAddr1 As String = ""
        Dim strCompAddr2 As String = ""
        Dim strCompCityStZip As String = ""
        Dim strCOMP_R_SLIN3 As String = ""
        Dim strCompPhone As String = ""
        Dim strCompEmail As String = ""
        Dim strEMAIL2 As String = ""
        Dim strCustPhone2 As String = ""
        Dim strCustEmail1 As String = ""
        Dim strCustEmail2 As String = ""
        Dim strCUsr4 As String = ""
        Dim strSigName As String = ""
        Dim strSigDate As String = ""
        Dim strSigImage As String = ""
        Dim strBase64SigImage As String = ""

        ' Kept apart from dataTable because labor notes are fetched while the labor rows in
        ' dataTable are still being enumerated; filling dataTable there would clear the rows under
        ' the loop.
        Dim dtLaborNotes As New DataTable
        Dim strSQL As String

        Dim sigBin() As Byte
        Dim strSigImg As String = ""

        ' The two connection strings differ only in Initial Catalog. SVDBName holds the work-order
        ' tables read through sql_command. DBName holds the customer and company tables read
        ' through sql_command_CUST.
        Dim strConn_SV As String = "Data Source=" & System.Web.HttpContext.Current.Session("DBServer") & ";Initial Catalog=" & System.Web.HttpContext.Current.Session("SVDBName") & ";Persist Security Info=True;User ID=" & System.Web.HttpContext.Current.Session("DBUserName") & ";Password=" & System.Web.HttpContext.Current.Session("DBUserPassword")
        Dim sql_conn_String As String = "Data Source=" & System.Web.HttpContext.Current.Session("DBServer") & ";Initial Catalog=" & System.Web.HttpContext.Current.Session("DBName") & ";Persist Security Info=True;User ID=" & System.Web.HttpContext.Current.Session("DBUserName") & ";Password=" & System.Web.HttpContext.Current.Session("DBUserPassword")

        sql_conn_SV = New SqlConnection(strConn_SV)
        sql_conn = New SqlConnection(sql_conn_String)
        ' Both connections stay open for the whole method, including the queries run inside the
        ' template loop, and are closed only after the final replacements.
        sql_conn_SV.Open()
        sql_conn.Open()

        bolTblCreated = False
        bolTblHasRows = False

        Dim row1 As DataRow

        '*********************************

        sqlcmd = "SELECT * FROM [WORK_ORDER] WHERE ([WORK_ORDER_NO] = @WO_NO)"

        Dim custAddID = ""
        Dim wOSiteName = ""
        Dim wOOpenDate = ""
        Dim wOPONo = ""
        Dim wOTermsCode = ""
        Dim wOSiteAddr1 = ""
        Dim wOSiteAddr2 = ""
        Dim wOSiteCstSt As String = ""
        Dim woContact1 = ""
        Dim wOPhone1 = ""
        Dim wODispNote = ""
        Dim wOUsr1 = ""
        Dim wOUsr2 = ""
        Dim wOUsr3 = ""
        Dim wOUsr4 = ""
        Dim dataTable As New DataTable
        ' This one command serves every work-order query below. Its CommandText is swapped each
        ' time, and each parameter added through SetSqlParam stays in its Parameters collection. A
        ' later query that references @WO_NO or @CUSTOMER therefore reuses the value set here or
        ' further up.
        Dim sql_command As New SqlCommand(sqlcmd, sql_conn_SV)
        SetSqlParam(sql_command, "@WO_NO", System.Web.HttpContext.Current.Session("WO_NO"))
        sql_adapt = New SqlDataAdapter(sql_command)

        sql_adapt.Fill(dataTable)
        ' Only the first row is read. When no work order matches, every field stays "" and the
        ' customer, equipment and site lookups below run with empty keys, so their tokens also
        ' come out blank.
        If dataTable.Rows.Count > 0 Then
            ' CUSTOMER is the customer key; the display name is read from the customer table below.
            strCustNo = Convert.ToString(dataTable.Rows(0).Item("CUSTOMER"))
            custAddID = Convert.ToString(dataTable.Rows(0).Item("ADDRESS_ID"))
            wOSiteName = Convert.ToString(dataTable.Rows(0).Item("SVC_SITE_NAME"))
            ' Convert.ToDateTime throws on a null OPEN_DATE, and nothing in this method catches
            ' it, so the whole body build fails for such a row.
            wOOpenDate = Convert.ToDateTime(dataTable.Rows(0).Item("OPEN_DATE"))
            wOPONo = Convert.ToString(dataTable.Rows(0).Item("PO_NO"))
            wOTermsCode = Convert.ToString(dataTable.Rows(0).Item("TERMS_CODE"))
            wOSiteAddr1 = Convert.ToString(dataTable.Rows(0).Item("SVC_ADDR_1"))
            wOSiteAddr2 = Convert.ToString(dataTable.Rows(0).Item("SVC_ADDR_2"))
            ' Builds "City, ST Zip". For example, Austin, TX and 78701 give "Austin, TX 78701".
            ' Null parts become "", so an all-null address still leaves the comma and spaces.
            wOSiteCstSt = Convert.ToString(dataTable.Rows(0).Item("SVC_CITY")) & ", " & Convert.ToString(dataTable.Rows(0).Item("SVC_STATE")) & " " & Convert.ToString(dataTable.Rows(0).Item("SVC_ZIP_CODE"))
            woContact1 = Convert.ToString(dataTable.Rows(0).Item("CONTACT_1_NAME"))
            wOPhone1 = Convert.ToString(dataTable.Rows(0).Item("CONTACT_1_PHONE"))
            wODispNote = Convert.ToString(dataTable.Rows(0).Item("DISPATCH_NOTE"))
            wOUsr1 = Convert.ToString(dataTable.Rows(0).Item("USR_DEFINED_1"))
            wOUsr2 = Convert.ToString(dataTable.Rows(0).Item("USR_DEFINED_2"))
            wOUsr3 = Convert.ToString(dataTable.Rows(0).Item("USR_DEFINED_3"))
            wOUsr4 = Convert.ToString(dataTable.Rows(0).Item("USR_DEFINED_4"))
        End If

        '*********************************
        'get eqpt/task info from WO_TASK

        sqlcmd = "SELECT NAME,MODEL,SERIAL_NO,DESCRIPTION,DESCRIPTION_2,LOCATION FROM [WO_TASK] WHERE ([WORK_ORDER_NO] = @WO_NO)"

        Dim eqptMod As String = ""
        Dim eqptSerNo As String = ""
        Dim eqptName As String = ""
        Dim eqptDesc1 As String = ""
        Dim eqptDesc2 As String = ""
        Dim eqptLoc As String = ""

        ' The same command, adapter and table are reused for each lookup: CommandText is replaced
        ' and Clear drops the previous rows. Clear keeps the earlier columns, and Fill adds any
        ' new ones, so only the columns named in the current query should be read afterwards.
        dataTable.Dispose()
        sql_command.CommandText = sqlcmd
        sql_adapt.Dispose()
        sql_adapt.SelectCommand = sql_command
        dataTable.Clear()
        sql_adapt.Fill(dataTable)
        ' With several tasks on the work order, only the first returned row feeds the #EQP...#
        ' tokens. The query has no ORDER BY, so which task that is depends on the server.
        If dataTable.Rows.Count > 0 Then
            eqptName = Convert.ToString(dataTable.Rows(0).Item("NAME"))
            eqptMod = Convert.ToString(dataTable.Rows(0).Item("MODEL"))
            eqptSerNo = Convert.ToString(dataTable.Rows(0).Item("SERIAL_NO"))
            eqptDesc1 = Convert.ToString(dataTable.Rows(0).Item("DESCRIPTION"))
            eqptDesc2 = Convert.ToString(dataTable.Rows(0).Item("DESCRIPTION_2"))
            eqptLoc = Convert.ToString(dataTable.Rows(0).Item("LOCATION"))
        End If

        '*********************************
        'get eqpt install date from CUST_EQUIPMENT
        sqlcmd = "SELECT INSTALL_DATE FROM [CUST_EQUIPMENT] WHERE ([CUSTOMER] = @CUSTOMER and [ADDRESS_ID] = @ADDRESS_ID" &
            " and [MODEL_ID] = @MODEL_ID and [SERIAL_NO] = @SERIAL_NO)"

        Dim eqptInstDt As String = ""

        dataTable.Dispose()
        sql_command.CommandText = sqlcmd
        ' These parameters stay on sql_command after this query. The SVC_ADDRESS lookup below
        ' depends on @CUSTOMER and @ADDRESS_ID still holding the work order's customer and
        ' address.
        SetSqlParam(sql_command, "@CUSTOMER", strCustNo)
        SetSqlParam(sql_command, "@ADDRESS_ID", custAddID)
        SetSqlParam(sql_command, "@MODEL_ID", eqptMod)
        SetSqlParam(sql_command, "@SERIAL_NO", eqptSerNo)
        sql_adapt.Dispose()
        sql_adapt.SelectCommand = sql_command
        dataTable.Clear()
        ' The install date is found only when customer, address, model and serial all match
        ' exactly. Model and serial come from the first task row, so a work order without tasks
        ' matches on empty strings.
        sql_adapt.Fill(dataTable)
        If dataTable.Rows.Count > 0 Then
            ' A null INSTALL_DATE leaves eqptInstDt as "", so #EQPINSTALLDATE# renders empty
            ' rather than as a default date.
            If Not IsDBNull(dataTable.Rows(0).Item("INSTALL_DATE")) Then eqptInstDt = Convert.ToDateTime(dataTable.Rows(0).Item("INSTALL_DATE"))
        End If

        '*********************************

        sqlcmd = "SELECT CONTACT_1,CONTACT_2,PHONE_1,PHONE_2,EMAIL_1,EMAIL_2 FROM [SVC_ADDRESS] WHERE ([CUSTOMER] = @CUSTOMER and [ADDRESS_ID] = @ADDRESS_ID)"

        Dim svc_contact_1 = ""
        Dim svc_contact_2 = ""
        Dim svc_phone_1 = ""
        Dim svc_phone_2 = ""
        Dim svc_email_1 = ""
        Dim svc_email_2 = ""

        ' No SetSqlParam call is needed here: @CUSTOMER and @ADDRESS_ID were set for the equipment
        ' query and are still on the command.
        dataTable.Dispose()
        sql_command.CommandText = sqlcmd
        sql_adapt.Dispose()
        sql_adapt.SelectCommand = sql_command
        dataTable.Clear()
        sql_adapt.Fill(dataTable)
        ' Only the first service-address row is used. If none matches, the #SITECONTACT#,
        ' #SITEPHONE# and #SITEEMAIL# tokens become empty.
        If dataTable.Rows.Count > 0 Then
            svc_contact_1 = Convert.ToString(dataTable.Rows(0).Item("CONTACT_1"))
            svc_contact_2 = Convert.ToString(dataTable.Rows(0).Item("CONTACT_2"))
            svc_phone_1 = Convert.ToString(dataTable.Rows(0).Item("PHONE_1"))
            svc_phone_2 = Convert.ToString(dataTable.Rows(0).Item("PHONE_2"))
            svc_email_1 = Convert.ToString(dataTable.Rows(0).Item("EMAIL_1"))
            svc_email_2 = Convert.ToString(dataTable.Rows(0).Item("EMAIL_2"))

        End If

        '*********************************

        sqlcmd = "SELECT DATE,NAME,SIG_IMAGE FROM [WO_SIGNATURES] WHERE ([WORK_ORDER_NO] = @WO_NO)"

        strSigImg = ""

        ' Clears any signature left in the session by an earlier call, so an email built now
        ' cannot pick up another work order's image. Only the #SIGIMAGE# branch sets it again.
        System.Web.HttpContext.Current.Session("Base64SigImage") = ""
        System.Web.HttpContext.Current.Session.Remove("Base64SigImage")

        dataTable.Dispose()
        sql_command.CommandText = sqlcmd
        sql_adapt.Dispose()
        sql_adapt.SelectCommand = sql_command
        dataTable.Clear()
        sql_adapt.Fill(dataTable)
        ' Only the first signature row is read. A row with a null image still supplies the
        ' signer's name and date, but strSigImg stays "", so #SIGIMAGE# outputs nothing.
        If dataTable.Rows.Count > 0 Then
            If IsDBNull(dataTable.Rows(0).Item("SIG_IMAGE")) Then
            Else
                sigBin = dataTable.Rows(0).Item("SIG_IMAGE")
                ' The stored bytes are base64-encoded whole, without checking their image format.
                ' The text is later used both as a data URI and as the session value for the email
                ' path.
                strSigImg = Convert.ToBase64String(sigBin, 0, sigBin.Length)
            End If

            strSigName = Convert.ToString(dataTable.Rows(0).Item("NAME"))
            ' DATE goes through Convert.ToString, so #SIGDATE# shows the server culture's default
            ' date-time text rather than a fixed format.
            strSigDate = Convert.ToString(dataTable.Rows(0).Item("DATE"))

        End If

        '*********************************
        'get the customers address info
        If System.Web.HttpContext.Current.Session("Platform") = "PBS" Then
            ' Both queries read the same facts from different customer tables. The column names
            ' differ per platform, so the mapping below has to test the same Session("Platform")
            ' value again.
            sqlcmd = "SELECT CUST_NAM,ADDR_1,ADDR_2,CITY,STATE,ZIPCODE,PRIMARY_CONTACT,SECONDARY_CONTACT,PRIMARY_PHONE,SECONDARY_PHONE,PRIMARY_EMAIL,SECONDARY_EMAIL FROM [CUSFIL00] WHERE ([CUST_NO] = @CUST_NO)"
        Else
            sqlcmd = "SELECT NAM,ADRS_1,ADRS_2,CITY,STATE,ZIP_COD,CONTCT_1,CONTCT_2,PHONE_1,PHONE_2,EMAIL_ADRS_1,EMAIL_ADRS_2 FROM [AR_CUST] WHERE ([CUST_NO] = @CUST_NO)"
        End If

        ' A second command is needed because customer and company tables are reached through
        ' sql_conn (DBName), not the work-order connection.
        Dim sql_command_CUST As New SqlCommand(sqlcmd, sql_conn)
        SetSqlParam(sql_command_CUST, "@CUST_NO", strCustNo)

        dataTable.Dispose()
        sql_adapt.Dispose()
        sql_adapt.SelectCommand = sql_command_CUST
        dataTable.Clear()
        sql_adapt.Fill(dataTable)
        ' When the customer is not found, every #CUST...# token except #CUSTNO# is replaced with
        ' an empty string.
        If dataTable.Rows.Count > 0 Then
            If System.Web.HttpContext.Current.Session("Platform") = "PBS" Then
                strCustName = Convert.ToString(dataTable.Rows(0).Item("CUST_NAM"))
                strCustAddr1 = Convert.ToString(dataTable.Rows(0).Item("ADDR_1"))
                strCustAddr2 = Convert.ToString(dataTable.Rows(0).Item("ADDR_2"))
                strCustCityStZip = Convert.ToString(dataTable.Rows(0).Item("CITY")) & ", " & Convert.ToString(dataTable.Rows(0).Item("STATE")) & " " & Convert.ToString(dataTable.Rows(0).Item("ZIPCODE"))
                strCustContact1 = Convert.ToString(dataTable.Rows(0).Item("PRIMARY_CONTACT"))
                strCustContact2 = Convert.ToString(dataTable.Rows(0).Item("SECONDARY_CONTACT"))
                strCustPhone1 = Convert.ToString(dataTable.Rows(0).Item("PRIMARY_PHONE"))
                strCustPhone2 = Convert.ToString(dataTable.Rows(0).Item("SECONDARY_PHONE"))
                strCustEmail1 = Convert.ToString(dataTable.Rows(0).Item("PRIMARY_EMAIL"))
                strCustEmail2 = Convert.ToString(dataTable.Rows(0).Item("SECONDARY_EMAIL"))
            Else
                strCustName = Convert.ToString(dataTable.Rows(0).Item("NAM"))
                strCustAddr1 = Convert.ToString(dataTable.Rows(0).Item("ADRS_1"))
                strCustAddr2 = Convert.ToString(dataTable.Rows(0).Item("ADRS_2"))
                strCustCityStZip = Convert.ToString(dataTable.Rows(0).Item("CITY")) & ", " & Convert.ToString(dataTable.Rows(0).Item("STATE")) & " " & Convert.ToString(dataTable.Rows(0).Item("ZIP_COD"))
                strCustContact1 = Convert.ToString(dataTable.Rows(0).Item("CONTCT_1"))
                strCustContact2 = Convert.ToString(dataTable.Rows(0).Item("CONTCT_2"))
                strCustPhone1 = Convert.ToString(dataTable.Rows(0).Item("PHONE_1"))
                strCustPhone2 = Convert.ToString(dataTable.Rows(0).Item("PHONE_2"))
                strCustEmail1 = Convert.ToString(dataTable.Rows(0).Item("EMAIL_ADRS_1"))
                strCustEmail2 = Convert.ToString(dataTable.Rows(0).Item("EMAIL_ADRS_2"))
            End If
        End If

        '*********************************
        'get My Company's info
        If System.Web.HttpContext.Current.Session("Platform") = "PBS" Then
            ' The company row is selected by the fixed key '1', so it does not depend on the work
            ' order or customer.
            sqlcmd = "SELECT COMP_DSPLY_NAM,COMP_ADDR_LIN_1,COMP_ADDR_LIN_2,COMP_ADDR_LIN_3,COMP_PHONE_NO FROM [COMPFI00] WHERE ([COMP_FIL_KEY] = '1')"
        Else
            sqlcmd = "SELECT NAM,ADRS_1,ADRS_2,CITY,STATE,ZIP_COD,PHONE_1,EMAIL_ADRS_1 FROM [SY_COMP] WHERE ([KEY_ID] = '1')"
        End If

        dataTable.Dispose()
        ' The command keeps its @CUST_NO parameter from the customer query; the company query does
        ' not reference it.
        sql_command_CUST.CommandText = sqlcmd
        sql_adapt.Dispose()
        sql_adapt.SelectCommand = sql_command_CUST
        dataTable.Clear()
        sql_adapt.Fill(dataTable)
        If dataTable.Rows.Count > 0 Then
            If System.Web.HttpContext.Current.Session("Platform") = "PBS" Then
                ' COMP_DSPLY_NAM is not used; #COMPANYNAME# comes from the
                ' session. PBS has no company e-mail, so #COMPANYEMAIL# is blank there.
                strCompAddr1 = Convert.ToString(dataTable.Rows(0).Item("COMP_ADDR_LIN_1"))
                strCompAddr2 = Convert.ToString(dataTable.Rows(0).Item("COMP_ADDR_LIN_2"))
                ' The third address line is used verbatim as the city/state/zip text on this
                ' platform, unlike the other branch, which composes it from three columns.
                strCompCityStZip = Convert.ToString(dataTable.Rows(0).Item("COMP_ADDR_LIN_3"))
                strCompPhone = Convert.ToString(dataTable.Rows(0).Item("COMP_PHONE_NO"))
                strCompEmail = ""
            Else
                strCompAddr1 = Convert.ToString(dataTable.Rows(0).Item("ADRS_1"))
                strCompAddr2 = Convert.ToString(dataTable.Rows(0).Item("ADRS_2"))
                ' Same "City, ST Zip" composition as the customer and site addresses, so null
                ' parts leave stray punctuation such as ",  ".
                strCompCityStZip = Convert.ToString(dataTable.Rows(0).Item("CITY")) & ", " & Convert.ToString(dataTable.Rows(0).Item("STATE")) & " " & Convert.ToString(dataTable.Rows(0).Item("ZIP_COD"))
                strCompPhone = Convert.ToString(dataTable.Rows(0).Item("PHONE_1"))
                strCompEmail = Convert.ToString(dataTable.Rows(0).Item("EMAIL_ADRS_1"))
            End If
        End If

        Dim strBodyText As String = ""
        ' The template is split only on CRLF. A template with bare LF line endings stays one
        ' element, so no whole-line block marker would ever match and the text would be copied as
        ' one line.
        Dim myStringArray() As String = Split(strBodyLayoutText, vbCrLf)

        ' Lines are appended to strBodyText with no separator, so the template lines have to carry
        ' their own HTML breaks or block tags to keep the layout.
        For i = 0 To UBound(myStringArray)
            'assume the WO note indicators are the last in the detail section of the body 
            If InStr(myStringArray(i), "PARTS") = 0 And InStr(myStringArray(i), "LABOR") = 0 And InStr(myStringArray(i), "MISCCHGS") = 0 And InStr(myStringArray(i), "TOTALCHGS") = 0 And bolTblHasRows = True Then
                strBodyText = strBodyText & "</tbody> </table> "
                bolTblHasRows = False
                bolTblCreated = False
            End If

            ' Block markers match only when the whole line equals the marker, with nothing else on
            ' the line. WO notes are printed only when PRT_ON_WO is "Y".
            If myStringArray(i) = "#WONOTES#" Then
                sqlcmd = "SELECT NOTE_ID,RAW_TEXT,PRT_ON_WO FROM [WO_NOTES] WHERE ([WORK_ORDER_NO] = @WO_NO)"

                dataTable.Dispose()
                sql_command.CommandText = sqlcmd
                sql_adapt.Dispose()
                sql_adapt.SelectCommand = sql_command

                dataTable.Clear()
                sql_adapt.Fill(dataTable)


                ' The wrapping div appears only when the work order has notes, but the trailing
                ' "<br> " is always added, so the marker always produces at least a line break.
                If dataTable.Rows.Count > 0 Then

                    strBodyText = strBodyText & "<div style=""width:80%""> "

                    For Each row1 In dataTable.Rows

                        If Not IsDBNull(row1.Item("PRT_ON_WO")) Then
                            ' Only the exact value "Y" prints a note; a null flag is skipped
                            ' before the comparison. The text is HTML-encoded and wrapped in a
                            ' pre-wrap block so its own line breaks and spacing survive.
                            If row1.Item("PRT_ON_WO") = "Y" Then
                                strBodyText = strBodyText & "<p><pre style='font-size: 100%; font-family: ""Times New Roman"", Times, serif; white-space: pre-wrap;'>" & HtmlText(row1.Item("RAW_TEXT")) & "</pre></p> "
                            End If
                        End If

                    Next

                    strBodyText = strBodyText & "</div> "

                End If

                strBodyText = strBodyText & "<br> "

            ElseIf myStringArray(i) = "#NOTES#" Or myStringArray(i) = "#INVCNOTES#" Then
                ' #NOTES# and #INVCNOTES# produce identical output. Both read WO_NOTES and filter
                ' on PRT_ON_INVOICE rather than PRT_ON_WO.
                sqlcmd = "SELECT NOTE_ID,RAW_TEXT,PRT_ON_INVOICE FROM [WO_NOTES] WHERE ([WORK_ORDER_NO] = @WO_NO)"

                dataTable.Dispose()
                sql_command.CommandText = sqlcmd
                sql_adapt.Dispose()
                sql_adapt.SelectCommand = sql_command

                dataTable.Clear()
                sql_adapt.Fill(dataTable)
                If dataTable.Rows.Count > 0 Then
                    strBodyText = strBodyText & "<div style=""width:80%""> "

                    For Each row In dataTable.Rows

                        If Not IsDBNull(row.Item("PRT_ON_INVOICE")) Then
                            If row.Item("PRT_ON_INVOICE") = "Y" Then
                                strBodyText = strBodyText & "<p><pre style='font-size: 100%; font-family: ""Times New Roman"", Times, serif; white-space: pre-wrap;'>" & HtmlText(row.Item("RAW_TEXT")) & "</pre></p> "
                            End If
                        End If

                    Next

                    strBodyText = strBodyText & "</div> "

                End If

                strBodyText = strBodyText & "<br> "
            ElseIf myStringArray(i) = "#EQPTASKWONOTES#" Then
                ' Task-level notes are collected for the whole work order, not just the first task
                ' used for the equipment tokens, and are filtered on PRT_ON_WO.
                sqlcmd = "SELECT NOTE_ID,RAW_TEXT,PRT_ON_WO FROM [WO_TASK_NOTES] WHERE ([WORK_ORDER_NO] = @WO_NO)"

                dataTable.Dispose()
                sql_command.CommandText = sqlcmd
                sql_adapt.Dispose()
                sql_adapt.SelectCommand = sql_command

                dataTable.Clear()
                sql_adapt.Fill(dataTable)
                If dataTable.Rows.Count > 0 Then
                    strBodyText = strBodyText & "<div style=""width:80%""> "

                    For Each row In dataTable.Rows

                        If Not IsDBNull(row.Item("PRT_ON_WO")) Then
                            If row.Item("PRT_ON_WO") = "Y" Then
                                strBodyText = strBodyText & "<p><pre style='font-size: 100%; font-family: ""Times New Roman"", Times, serif; white-space: pre-wrap;'>" & HtmlText(row.Item("RAW_TEXT")) & "</pre></p> "
                            End If
                        End If

                    Next

                    strBodyText = strBodyText & "</div> "

                End If

                strBodyText = strBodyText & "<br> "
            ElseIf myStringArray(i) = "#PARTS#" Or myStringArray(i) = "#PARTSNOPRICE#" Then
                ' The header is written only when no table is open, so a parts block that follows
                ' a labor block in the same run adds rows under the existing header.
                If bolTblCreated = False Then
                    strBodyText = strBodyText & "<table border=""0"" cellpadding=""6"" cellspacing=""1"" style=""background-color:#E6E6FA;border-style:hidden;"" width=""80%"">"
                    strBodyText = strBodyText & "<tbody> "
                    strBodyText = strBodyText & "<tr> "
                    strBodyText = strBodyText & "<td><strong>Qty</strong></td> "
                    strBodyText = strBodyText & "<td><strong>Unit</strong></td> "
                    strBodyText = strBodyText & "<td><strong>Item</strong></td> "
                    strBodyText = strBodyText & "<td><strong>Description</strong></td> "
                    ' Any marker containing NOPRICE drops the "Extended price" column; the row
                    ' code below uses the same test so cell counts match the header.
                    If InStr(myStringArray(i), "NOPRICE") = 0 Then strBodyText = strBodyText & "<td style=""text-align: right;""><strong>Extended price</strong></td> "
                    strBodyText = strBodyText & "</tr> "
                    bolTblCreated = True
                End If
                ' Marks the table as used so the next non-charge line, or the end of the template,
                ' writes the closing tags.
                bolTblHasRows = True

                sqlcmd = "SELECT * FROM [WO_PARTS] WHERE ([WORK_ORDER_NO] = @WO_NO)"

                dataTable.Clear()
                sql_command.CommandText = sqlcmd
                sql_adapt.Dispose()
                sql_adapt.SelectCommand = sql_command

                sql_adapt.Fill(dataTable)
                If dataTable.Rows.Count > 0 Then
                    For Each row In dataTable.Rows
                        strBodyText = strBodyText & "<tr> "
                        ' A null Qty_Used renders as an empty cell because HtmlText turns DBNull
                        ' into "".
                        strBodyText = strBodyText & "<td>" & HtmlText(row.Item("Qty_Used")) & "</td> "
                        ' Unit defaults to EACH when Qty_Unit is null or empty; the null test must
                        ' come first because comparing DBNull with "" would fail.
                        If IsDBNull(row.Item("Qty_Unit")) Then
                            strBodyText = strBodyText & "<td>EACH</td> "
                        ElseIf row.Item("Qty_Unit") = "" Then
                            strBodyText = strBodyText & "<td>EACH</td> "
                        Else
                            strBodyText = strBodyText & "<td>" & HtmlText(row.Item("Qty_Unit")) & "</td> "
                        End If
                        strBodyText = strBodyText & "<td>" & HtmlText(row.Item("Item_No")) & "</td> "
                        strBodyText = strBodyText & "<td>" & HtmlText(row.Item("Description")) & "</td> "

                        If InStr(myStringArray(i), "NOPRICE") = 0 Then
                            If Not (IsDBNull(row.Item("Qty_Used"))) And Not (IsDBNull(row.Item("Unit_Price"))) Then
                                ' The extended price is Qty_Used × Unit_Price, shown with two
                                ' decimals and the culture's group separator. For example, 3 ×
                                ' 12.5 gives "37.50" and 10 × 123.45 gives "1,234.50" in an en-US
                                ' culture. A null in either column leaves the cell blank.
                                strBodyText = strBodyText & "<td style=""text-align: right;"">" & String.Format("{0:N2}", (row.Item("Qty_Used") * row.Item("Unit_Price"))) & "</td> "
                            Else
                                strBodyText = strBodyText & "<td> </td> "
                            End If
                        End If

                        strBodyText = strBodyText & "</tr> "

                    Next
                End If

            ElseIf myStringArray(i) = "#LABOR#" Or myStringArray(i) = "#LABORWITHNOTES#" Or myStringArray(i) = "#LABORNOPRICE#" Or myStringArray(i) = "#LABORWITHNOTESNOPRICE#" Then
                If bolTblCreated = False Then
                    strBodyText = strBodyText & "<table border=""0"" cellpadding=""6"" cellspacing=""1"" style=""background-color:#E6E6FA;border-style:hidden;"" width=""80%"">"
                    strBodyText = strBodyText & "<tbody> "
                    strBodyText = strBodyText & "<tr> "
                    strBodyText = strBodyText & "<td><strong>Qty</strong></td> "
                    strBodyText = strBodyText & "<td><strong>Unit</strong></td> "
                    strBodyText = strBodyText & "<td><strong>Item</strong></td> "
                    strBodyText = strBodyText & "<td><strong>Description</strong></td> "
                    If InStr(myStringArray(i), "NOPRICE") = 0 Then strBodyText = strBodyText & "<td style=""text-align: right;""><strong>Extended price</strong></td> "
                    strBodyText = strBodyText & "</tr> "
                    bolTblCreated = True
                End If
                bolTblHasRows = True

                sqlcmd = "SELECT * FROM [WO_LABOR] WHERE ([WORK_ORDER_NO] = @WO_NO)"

                dataTable.Clear()
                sql_command.CommandText = sqlcmd
                sql_adapt.Dispose()
                sql_adapt.SelectCommand = sql_command

                sql_adapt.Fill(dataTable)
                If dataTable.Rows.Count > 0 Then
                    For Each row In dataTable.Rows
                        strBodyText = strBodyText & "<tr> "
                        ' Labor rows reuse the parts columns: the quantity column holds
                        ' Hours_To_Bill, the unit is always HOURS and the item column holds
                        ' Tech_ID.
                        strBodyText = strBodyText & "<td>" & HtmlText(row.Item("Hours_To_Bill")) & "</td> "
                        strBodyText = strBodyText & "<td>HOURS</td> "
                        strBodyText = strBodyText & "<td>" & HtmlText(row.Item("Tech_ID")) & "</td> "
                        ' The description depends on Qty_Unit, not on Work_Description. A null or
                        ' empty Qty_Unit prints "Service Labor", and any other value prints
                        ' Work_Description.
                        If IsDBNull(row.Item("Qty_Unit")) Then
                            strBodyText = strBodyText & "<td>Service Labor</td> "
                        ElseIf row.Item("Qty_Unit") = "" Then
                            strBodyText = strBodyText & "<td>Service Labor</td> "
                        Else
                            strBodyText = strBodyText & "<td>" & HtmlText(row.Item("Work_Description")) & "</td> "
                        End If

                        If InStr(myStringArray(i), "NOPRICE") = 0 Then
                            If Not (IsDBNull(row.Item("Hours_To_Bill"))) And Not (IsDBNull(row.Item("Hourly_Price"))) Then
                                ' The labor price is Hours_To_Bill × Hourly_Price. For example,
                                ' 2.5 hours at 80 gives "200.00". A null in either column leaves
                                ' the cell blank.
                                strBodyText = strBodyText & "<td style=""text-align: right;"">" & String.Format("{0:N2}", (row.Item("Hours_To_Bill") * row.Item("Hourly_Price"))) & "</td> "
                            Else
                                strBodyText = strBodyText & "<td> </td> "
                            End If
                        End If

                        strBodyText = strBodyText & "</tr> "

                        ' WITHNOTES variants query the notes of each labor line separately, keyed
                        ' by work order, task sequence and labor sequence taken from the labor row
                        ' itself.
                        If InStr(myStringArray(i), "WITHNOTES") > 0 Then
                            sqlcmd = "SELECT [NOTE_ID],[NOTE_TEXT],[PRT_ON_WO],[PRT_ON_INVOICE],[RAW_TEXT] FROM [WO_LABOR_NOTES] WHERE ([WORK_ORDER_NO] = @LBR_WO_NO" &
                         " and [TASK_SEQ_NO] = @TASK_SEQ_NO and [LBR_SEQ_NO] = @LBR_SEQ_NO)"

                            sql_command.CommandText = sqlcmd
                            ' Distinct parameter names are used so @WO_NO stays intact for the
                            ' queries that later markers run on this same command.
                            SetSqlParam(sql_command, "@LBR_WO_NO", row.Item("WORK_ORDER_NO"))
                            SetSqlParam(sql_command, "@TASK_SEQ_NO", row.Item("TASK_SEQ_NO"))
                            SetSqlParam(sql_command, "@LBR_SEQ_NO", row.Item("LBR_SEQ_NO"))
                            sql_adapt.Dispose()
                            sql_adapt.SelectCommand = sql_command
                            dtLaborNotes.Clear()
                            sql_adapt.Fill(dtLaborNotes)
                            If dtLaborNotes.Rows.Count > 0 Then
                                For Each row1 In dtLaborNotes.Rows
                                    If IsDBNull(row1.Item("PRT_ON_INVOICE")) Then
                                    Else
                                        ' Labor notes are printed only when PRT_ON_INVOICE is "Y",
                                        ' for both priced and unpriced variants. Each note takes
                                        ' its own row with the text in the description column.
                                        If row1.Item("PRT_ON_INVOICE") = "Y" Then
                                            strBodyText = strBodyText & "<tr> "
                                            strBodyText = strBodyText & "<td> </td> "
                                            strBodyText = strBodyText & "<td> </td> "
                                            strBodyText = strBodyText & "<td> </td> "
                                            strBodyText = strBodyText & "<td><pre style='font-size: 100%; font-family: ""Times New Roman"", Times, serif; white-space: pre-wrap;'>" & HtmlText(row1.Item("RAW_TEXT")) & "</pre></td> "
                                            ' The padding cell is added only when the table has a
                                            ' price column, keeping the note row as wide as the
                                            ' labor rows.
                                            If InStr(myStringArray(i), "NOPRICE") = 0 Then strBodyText = strBodyText & "<td> </td> "
                                            strBodyText = strBodyText & "</tr> "

                                        End If
                                    End If
                                Next
                            End If

                        End If

                    Next
                End If

            ElseIf myStringArray(i) = "#MISCCHGS#" Or myStringArray(i) = "#MISCCHGSNOPRICE#" Then

                ' When misc charges open the table, the header gets the price column only for the
                ' exact marker #MISCCHGS#, which matches the NOPRICE test the rows use.
                If bolTblCreated = False Then
                    strBodyText = strBodyText & "<table border=""0"" cellpadding=""6"" cellspacing=""1"" style=""background-color:#E6E6FA;border-style:hidden;"" width=""80%"">"
                    strBodyText = strBodyText & "<tbody> "
                    strBodyText = strBodyText & "<tr> "
                    strBodyText = strBodyText & "<td><strong>Qty</strong></td> "
                    strBodyText = strBodyText & "<td><strong>Unit</strong></td> "
                    strBodyText = strBodyText & "<td><strong>Item</strong></td> "
                    strBodyText = strBodyText & "<td><strong>Description</strong></td> "
                    If myStringArray(i) = "#MISCCHGS#" Then
                        strBodyText = strBodyText & "<td style=""text-align: right;""><strong>Extended price</strong></td> "
                    End If
                    strBodyText = strBodyText & "</tr> "
                    bolTblCreated = True
                End If
                bolTblHasRows = True

                sqlcmd = "SELECT * FROM [WO_ADDL_CHG] WHERE ([WORK_ORDER_NO] = @WO_NO)"

                dataTable.Clear()
                sql_command.CommandText = sqlcmd
                sql_adapt.Dispose()
                sql_adapt.SelectCommand = sql_command

                sql_adapt.Fill(dataTable)
                If dataTable.Rows.Count > 0 Then
                    For Each row In dataTable.Rows
                        ' A charge with a null Amount is skipped entirely, description included,
                        ' so it never shows as an unpriced line.
                        If Not IsDBNull(row.Item("Amount")) Then
                            strBodyText = strBodyText & "<tr> "
                            strBodyText = strBodyText & "<td> </td> "
                            strBodyText = strBodyText & "<td> </td> "
                            strBodyText = strBodyText & "<td> </td> "
                            strBodyText = strBodyText & "<td>" & HtmlText(row.Item("Description")) & "</td> "
                            ' The amount is printed as stored, with two decimals. The Qty, Unit
                            ' and Item cells stay blank because misc charges carry only a
                            ' description.
                            If InStr(myStringArray(i), "NOPRICE") = 0 Then strBodyText = strBodyText & "<td style=""text-align: right;"">" & String.Format("{0:N2}", row.Item("Amount")) & "</td> "
                            strBodyText = strBodyText & "</tr> "
                        End If
                    Next
                End If

            ElseIf myStringArray(i) = "#TOTALCHGS#" Then

                ' The totals header always includes the price column, since the tax and total rows
                ' are meaningless without amounts.
                If bolTblCreated = False Then
                    strBodyText = strBodyText & "<table border=""0"" cellpadding=""6"" cellspacing=""1"" style=""background-color:#E6E6FA;border-style:hidden;"" width=""80%"">"
                    strBodyText = strBodyText & "<tbody> "
                    strBodyText = strBodyText & "<tr> "
                    strBodyText = strBodyText & "<td><strong>Qty</strong></td> "
                    strBodyText = strBodyText & "<td><strong>Unit</strong></td> "
                    strBodyText = strBodyText & "<td><strong>Item</strong></td> "
                    strBodyText = strBodyText & "<td><strong>Description</strong></td> "
                    strBodyText = strBodyText & "<td style=""text-align: right;""><strong>Extended price</strong></td> "
                    strBodyText = strBodyText & "</tr> "
                    bolTblCreated = True
                End If
                bolTblHasRows = True

                strBodyText = strBodyText & "<tr> "
                strBodyText = strBodyText & "<td> </td> "
                strBodyText = strBodyText & "<td> </td> "
                strBodyText = strBodyText & "<td> </td> "
                strBodyText = strBodyText & "<td>Taxes</td> "
                ' Both figures come from the caller's arguments. For example, dblTaxAmt 8.25 and
                ' dblTotChgs 108.25 print "8.25" and "108.25" whatever rows appear above.
                strBodyText = strBodyText & "<td style=""text-align: right;"">" & String.Format("{0:N2}", dblTaxAmt) & "</td> "
                strBodyText = strBodyText & "</tr> "
                strBodyText = strBodyText & "<tr> "
                strBodyText = strBodyText & "<td> </td> "
                strBodyText = strBodyText & "<td> </td> "
                strBodyText = strBodyText & "<td> </td> "
                strBodyText = strBodyText & "<td>Total</td> "
                strBodyText = strBodyText & "<td style=""text-align: right;"">" & String.Format("{0:N2}", dblTotChgs) & "</td> "
                strBodyText = strBodyText & "</tr> "

            ElseIf myStringArray(i) = "#SIGIMAGE#" Then
                ' Nothing is written when there is no signature image. For email, the body
                ' references content ID SigImage and the base64 text is left in
                ' Session("Base64SigImage"); the reference resolves only if the sent message
                ' carries a part with that content ID.
                If strSigImg > "" Then
                    If bolEmail = True Then
                        strBodyText = strBodyText & "<img src=""cid:SigImage"">"
                        System.Web.HttpContext.Current.Session("Base64SigImage") = strSigImg
                    Else
                        ' For display, the image is inlined as a data URI labeled PNG, so the
                        ' bytes stored in SIG_IMAGE must be PNG for browsers to show it.
                        strBodyText = strBodyText & "<img src=""data:image/png;base64,"
                        strBodyText = strBodyText & strSigImg
                        strBodyText = strBodyText & """>"
                    End If
                End If
            ElseIf InStr(myStringArray(i), "COMPANYADDR2") > 0 And strCompAddr2 = "" And UBound(Split(myStringArray(i), "#")) = 2 Then
            Else
                ' Other lines are copied unchanged and their tokens are filled in after the loop.
                ' The empty branch above drops a line containing COMPANYADDR2 when the company has
                ' no second address line and the line has exactly two "#" characters.
                ' "#COMPANYADDR2#<br>" splits into three parts and is dropped, so no blank line
                ' remains; a line with four "#" is kept.
                strBodyText = strBodyText & myStringArray(i)
            End If
        Next
        ' Closes a table that is still open when the template ends on a charge marker.
        If bolTblHasRows = True Then strBodyText = strBodyText & "</tbody> </table> "

        ' Replacement runs once over the finished HTML, so tokens are also replaced inside
        ' generated note text and inside earlier substituted values. Every value is HTML-encoded
        ' first. A token with no matching line here stays in the output literally.
        strBodyText = Replace(strBodyText, "#WONO#", HtmlText(System.Web.HttpContext.Current.Session("WO_NO")))
        strBodyText = Replace(strBodyText, "#OPENDATE#", HtmlText(wOOpenDate))
        strBodyText = Replace(strBodyText, "#CUSTNO#", HtmlText(strCustNo))
        strBodyText = Replace(strBodyText, "#SVCADDRID#", HtmlText(custAddID))
        strBodyText = Replace(strBodyText, "#PONO#", HtmlText(wOPONo))
        strBodyText = Replace(strBodyText, "#TERMS#", HtmlText(wOTermsCode))
        strBodyText = Replace(strBodyText, "#WOCONTACT#", HtmlText(woContact1))
        strBodyText = Replace(strBodyText, "#WOPHONE#", HtmlText(wOPhone1))
        strBodyText = Replace(strBodyText, "#CUSTNAME#", HtmlText(strCustName))
        strBodyText = Replace(strBodyText, "#CUSTADDRESS1#", HtmlText(strCustAddr1))
        strBodyText = Replace(strBodyText, "#CUSTADDRESS2#", HtmlText(strCustAddr2))
        strBodyText = Replace(strBodyText, "#CUSTCITYSTZIP#", HtmlText(strCustCityStZip))
        strBodyText = Replace(strBodyText, "#CUSTCONTACT1#", HtmlText(strCustContact1))
        strBodyText = Replace(strBodyText, "#CUSTCONTACT2#", HtmlText(strCustContact2))
        strBodyText = Replace(strBodyText, "#CUSTPHONE1#", HtmlText(strCustPhone1))
        strBodyText = Replace(strBodyText, "#CUSTPHONE2#", HtmlText(strCustPhone2))
        strBodyText = Replace(strBodyText, "#CUSTEMAIL1#", HtmlText(strCustEmail1))
        strBodyText = Replace(strBodyText, "#CUSTEMAIL2#", HtmlText(strCustEmail2))
        strBodyText = Replace(strBodyText, "#SITENAME#", HtmlText(wOSiteName))
        strBodyText = Replace(strBodyText, "#SITEADDRESS1#", HtmlText(wOSiteAddr1))
        strBodyText = Replace(strBodyText, "#SITEADDRESS2#", HtmlText(wOSiteAddr2))
        strBodyText = Replace(strBodyText, "#SITECITYSTZIP#", HtmlText(wOSiteCstSt))
        strBodyText = Replace(strBodyText, "#SITECONTACT1#", HtmlText(svc_contact_1))
        strBodyText = Replace(strBodyText, "#SITECONTACT2#", HtmlText(svc_contact_2))
        strBodyText = Replace(strBodyText, "#SITEPHONE1#", HtmlText(svc_phone_1))
        strBodyText = Replace(strBodyText, "#SITEPHONE2#", HtmlText(svc_phone_2))
        strBodyText = Replace(strBodyText, "#SITEEMAIL1#", HtmlText(svc_email_1))
        strBodyText = Replace(strBodyText, "#SITEEMAIL2#", HtmlText(svc_email_2))
        strBodyText = Replace(strBodyText, "#DISPATCHNOTE#", HtmlText(wODispNote))
        strBodyText = Replace(strBodyText, "#USRDEFINED1#", HtmlText(wOUsr1))
        strBodyText = Replace(strBodyText, "#USRDEFINED2#", HtmlText(wOUsr2))
        strBodyText = Replace(strBodyText, "#USRDEFINED3#", HtmlText(wOUsr3))
        strBodyText = Replace(strBodyText, "#USRDEFINED4#", HtmlText(wOUsr4))

        strBodyText = Replace(strBodyText, "#EQPTASKNAME#", HtmlText(eqptName))
        strBodyText = Replace(strBodyText, "#EQPMODEL#", HtmlText(eqptMod))
        strBodyText = Replace(strBodyText, "#EQPSERIAL#", HtmlText(eqptSerNo))
        strBodyText = Replace(strBodyText, "#EQPDESC1#", HtmlText(eqptDesc1))
        strBodyText = Replace(strBodyText, "#EQPDESC2#", HtmlText(eqptDesc2))
        strBodyText = Replace(strBodyText, "#EQPLOCATION#", HtmlText(eqptLoc))
        strBodyText = Replace(strBodyText, "#EQPINSTALLDATE#", HtmlText(eqptInstDt))
        strBodyText = Replace(strBodyText, "#SIGNAME#", HtmlText(strSigName))
        strBodyText = Replace(strBodyText, "#SIGDATE#", HtmlText(strSigDate))
        ' The company name comes from the session, not from the company row read above.
        strBodyText = Replace(strBodyText, "#COMPANYNAME#", HtmlText(System.Web.HttpContext.Current.Session("CompanyName")))
        strBodyText = Replace(strBodyText, "#COMPANYADDR1#", HtmlText(strCompAddr1))
        strBodyText = Replace(strBodyText, "#COMPANYADDR2#", HtmlText(strCompAddr2))
        strBodyText = Replace(strBodyText, "#COMPANYCITYSTZIP#", HtmlText(strCompCityStZip))
        strBodyText = Replace(strBodyText, "#COMPANYPHONE#", HtmlText(strCompPhone))
        strBodyText = Replace(strBodyText, "#COMPANYEMAIL#", HtmlText(strCompEmail))


        ' Connections and commands are released only here, after the last query and replacement.
        ' The returned string holds no reference to them.
        sql_conn_SV.Close()
        sql_conn_SV.Dispose()

        sql_conn.Close()
        sql_conn.Dispose()

        sql_command.Dispose()
        sql_command_CUST.Dispose()

        dataTable.Dispose()
        dtLaborNotes.Dispose()
        sql_adapt.Dispose()

        Return strBodyText
    End Function


    ''' <summary>
    ''' Returns a string array indexed (row, column) with one column per tax line. Row 0 is the
    ''' amount, row 1 the authority code, row 2 the rule code and row 3 the tax account; the "PBS"
    ''' paths leave rows 1 and 2 as "". strTaxCat is used only on the "CP" path.
    ''' </summary>
    Public Function CalcTaxAmts(ByVal dblTaxableAmt As Double, ByVal strTaxCode As String, ByVal strTaxCat As String) As String(,)
        Dim arrTaxAmts(,) As String

        If System.Web.HttpContext.Current.Session("Platform") = "CP" Then
            arrTaxAmts = CalcTaxAmtsCP(dblTaxableAmt, strTaxCode, strTaxCat)
        ElseIf System.Web.HttpContext.Current.Session("Platform") = "GP" Then
        ElseIf System.Web.HttpContext.Current.Session("Platform") = "PBS" Then
            arrTaxAmts = CalcTaxAmtsPBS(dblTaxableAmt, strTaxCode)
        End If

        Return arrTaxAmts

    End Function

    ''' <summary>
    ''' Resolves the tax code to its authorities in SEQ_NO order, then each authority to its rules
    ''' in RUL_SEQ_NO order, and emits one column per rule. Matching rules within the minimum and
    ''' maximum bounds add their tiered tax. A negative amount is taxed as positive and the stored
    ''' amounts are negated.
    ''' </summary>
    Public Function CalcTaxAmtsCP(ByVal dblTaxableAmt As Double, ByVal strTaxCode As String, ByVal strTaxCat As String) As String(,)

        ' Any runtime error in the queries or the late-bound comparisons jumps to err_CalcTaxAmts,
        ' which returns a single column with a zero amount instead of raising to the caller.
        On Error GoTo err_CalcTaxAmts

        Dim sql_conn As SqlConnection
        Dim sql_conn_ERP As SqlConnection
        Dim sql_select As String
        Dim sql_command As SqlCommand
        Dim sql_command_ERP As SqlCommand
        Dim dv As DataView
        Dim ds As New DataSet
        Dim sql_adapt As SqlDataAdapter
        Dim sql_conn_String As String
        Dim sql_conn_String_ERP As String
        Dim ds_SY_COMP As New DataSet
        Dim ds_AR_TAX_COD_AUTH As New DataSet
        Dim ds_SY_TAX_AUTH_RUL As New DataSet
        Dim ds_AR_TAX_ACCT As New DataSet
        Dim arrTaxAmts(,) As String
        Dim RunTtlTxChg As Double = 0
        Dim RunTtlCrTxChg As Double = 0
        Dim intTaxCnt As Integer
        Dim intMainLen As Integer
        Dim intMainStart As Integer
        Dim intSubLen As Integer
        Dim intSubStart As Integer
        Dim bolChgToNegVal As Boolean
        Dim ds_TAX_PRFX_VAL As String
        Dim strTaxCatOvr As String

        sql_conn_String_ERP = "Data Source=" & System.Web.HttpContext.Current.Session("DBServer") & ";Initial Catalog=" & System.Web.HttpContext.Current.Session("SVDBName") & ";Persist Security Info=True;User ID=" & System.Web.HttpContext.Current.Session("DBUserName") & ";Password=" & System.Web.HttpContext.Current.Session("DBUserPassword")
        sql_conn_String = "Data Source=" & System.Web.HttpContext.Current.Session("DBServer") & ";Initial Catalog=" & System.Web.HttpContext.Current.Session("DBName") & ";Persist Security Info=True;User ID=" & System.Web.HttpContext.Current.Session("DBUserName") & ";Password=" & System.Web.HttpContext.Current.Session("DBUserPassword")
        sql_conn_ERP = New SqlConnection(sql_conn_String_ERP)
        sql_conn = New SqlConnection(sql_conn_String)
        sql_conn_ERP.Open()
        sql_conn.Open()

        ' The account layout is read from the company row with KEY_ID '1'. With no row, the start
        ' and length values stay 0.
        sql_select = "Select * from SY_COMP where KEY_ID = '1'"

        sql_command_ERP = New SqlCommand(sql_select, sql_conn_ERP)
        sql_command = New SqlCommand(sql_select, sql_conn)
        ds = New DataSet
        ds_SY_COMP = New DataSet
        ds_AR_TAX_COD_AUTH = New DataSet
        ds_AR_TAX_ACCT = New DataSet
        sql_adapt = New SqlDataAdapter(sql_command)
        sql_adapt.Fill(ds_SY_COMP)
        If ds_SY_COMP.Tables(0).Rows.Count > 0 Then
            ' Start positions and lengths are 1-based character positions, as used with Mid below.
            ' With several rows, the last row wins.
            intMainStart = ds_SY_COMP.Tables(0).Rows(ds_SY_COMP.Tables(0).Rows.Count - 1)("MAIN_ACCT_START")
            intMainLen = ds_SY_COMP.Tables(0).Rows(ds_SY_COMP.Tables(0).Rows.Count - 1)("MAIN_ACCT_LEN")
            intSubStart = ds_SY_COMP.Tables(0).Rows(ds_SY_COMP.Tables(0).Rows.Count - 1)("PFT_CTR_START")
            intSubLen = ds_SY_COMP.Tables(0).Rows(ds_SY_COMP.Tables(0).Rows.Count - 1)("PFT_CTR_LEN")
        End If

        ' No profit-center account is read here, so the value stays empty and every rule, method S
        ' included, keeps its own TAX_ACCT_NO.
        ds_TAX_PRFX_VAL = ""


        'get tax authority from tax code
        If dblTaxableAmt < 0 Then
            ' Taxes are computed on the absolute amount and each stored amount is negated
            ' afterwards. For example, -100 at 8% is computed as 8 and stored as -8.
            bolChgToNegVal = True
            dblTaxableAmt = dblTaxableAmt * -1
        Else : bolChgToNegVal = False
        End If

        ' Authorities are processed in SEQ_NO order. The order matters because compounding rules
        ' raise the base for every later rule and authority in this call.
        sql_select = "select TAX_COD, SEQ_NO, AUTH_COD from AR_TAX_COD_AUTH where TAX_COD = @TAX_COD order by TAX_COD, SEQ_NO"

        ds_SY_COMP.Dispose()
        sql_adapt.Dispose()
        sql_command.CommandText = sql_select
        SetSqlParam(sql_command, "@TAX_COD", strTaxCode)
        sql_adapt.SelectCommand = sql_command
        ds_AR_TAX_COD_AUTH.Clear()
        sql_adapt.Fill(ds_AR_TAX_COD_AUTH)

        ' When the tax code has no authorities, the Else branch returns one zero-amount column.
        If ds_AR_TAX_COD_AUTH.Tables(0).Rows.Count > 0 Then
            Dim myAR_TAX_COD_AUTH_ROW As DataRow
            For Each myAR_TAX_COD_AUTH_ROW In ds_AR_TAX_COD_AUTH.Tables(0).Rows

                sql_select = "select * from SY_TAX_AUTH_RUL where AUTH_COD = @AUTH_COD order by AUTH_COD, RUL_SEQ_NO"

                sql_command.CommandText = sql_select
                ' @AUTH_COD is added on the first authority and overwritten for each later one;
                ' @TAX_COD stays attached but is not referenced by this query.
                SetSqlParam(sql_command, "@AUTH_COD", myAR_TAX_COD_AUTH_ROW("AUTH_COD"))
                sql_adapt.Dispose()
                sql_adapt.SelectCommand = sql_command
                ' Clear empties the rule table so each authority starts with only its own rules.
                ds_SY_TAX_AUTH_RUL.Clear()
                sql_adapt.Fill(ds_SY_TAX_AUTH_RUL)
                If ds_SY_TAX_AUTH_RUL.Tables(0).Rows.Count > 0 Then
                    ' A caller passing "*" takes the first category of the authority's first rule
                    ' when that rule is in mode "C". The new strTaxCat then stays in force for all
                    ' later rules and authorities. For example, "*" with a first-rule code "FOOD"
                    ' makes every later "C" or "E" test use "FOOD".
                    If ds_SY_TAX_AUTH_RUL.Tables(0).Rows(0).Item("RUL_APPLY_TO_CATEG_MOD") = "C" And strTaxCat = "*" Then strTaxCat = Convert.ToString(ds_SY_TAX_AUTH_RUL.Tables(0).Rows(0).Item("TAX_CATEG_COD_1"))
                    Dim myCODE_TAX_AUTH_RUL_ROW As DataRow
                    For Each myCODE_TAX_AUTH_RUL_ROW In ds_SY_TAX_AUTH_RUL.Tables(0).Rows
                        ' VB's And binds tighter than Or. A rule therefore applies when its mode
                        ' is "*", or when it is "C" and strTaxCat equals one of
                        ' TAX_CATEG_COD_1..6, or when it is "E" and strTaxCat equals none of the
                        ' non-null codes. Modes "C" and "E" both need a non-empty category. A null
                        ' code reads as "", so it matches no category and excludes none.
                        If (myCODE_TAX_AUTH_RUL_ROW("RUL_APPLY_TO_CATEG_MOD") <> "!" And myCODE_TAX_AUTH_RUL_ROW("RUL_APPLY_TO_CATEG_MOD") = "*") _
                        Or (myCODE_TAX_AUTH_RUL_ROW("RUL_APPLY_TO_CATEG_MOD") = "C" And strTaxCat > "") And _
                                (strTaxCat = Convert.ToString(myCODE_TAX_AUTH_RUL_ROW("TAX_CATEG_COD_1")) Or _
                                    strTaxCat = Convert.ToString(myCODE_TAX_AUTH_RUL_ROW("TAX_CATEG_COD_2")) Or _
                                    strTaxCat = Convert.ToString(myCODE_TAX_AUTH_RUL_ROW("TAX_CATEG_COD_3")) Or _
                                    strTaxCat = Convert.ToString(myCODE_TAX_AUTH_RUL_ROW("TAX_CATEG_COD_4")) Or _
                                    strTaxCat = Convert.ToString(myCODE_TAX_AUTH_RUL_ROW("TAX_CATEG_COD_5")) Or _
                                    strTaxCat = Convert.ToString(myCODE_TAX_AUTH_RUL_ROW("TAX_CATEG_COD_6"))) _
                        Or (myCODE_TAX_AUTH_RUL_ROW("RUL_APPLY_TO_CATEG_MOD") = "E" And strTaxCat > "" And _
                                (strTaxCat <> Convert.ToString(myCODE_TAX_AUTH_RUL_ROW("TAX_CATEG_COD_1")) Or IsDBNull(myCODE_TAX_AUTH_RUL_ROW("TAX_CATEG_COD_1")) = True) And _
                                (strTaxCat <> Convert.ToString(myCODE_TAX_AUTH_RUL_ROW("TAX_CATEG_COD_2")) Or IsDBNull(myCODE_TAX_AUTH_RUL_ROW("TAX_CATEG_COD_2")) = True) And _
                                (strTaxCat <> Convert.ToString(myCODE_TAX_AUTH_RUL_ROW("TAX_CATEG_COD_3")) Or IsDBNull(myCODE_TAX_AUTH_RUL_ROW("TAX_CATEG_COD_3")) = True) And _
                                (strTaxCat <> Convert.ToString(myCODE_TAX_AUTH_RUL_ROW("TAX_CATEG_COD_4")) Or IsDBNull(myCODE_TAX_AUTH_RUL_ROW("TAX_CATEG_COD_4")) = True) And _
                                (strTaxCat <> Convert.ToString(myCODE_TAX_AUTH_RUL_ROW("TAX_CATEG_COD_5")) Or IsDBNull(myCODE_TAX_AUTH_RUL_ROW("TAX_CATEG_COD_5")) = True) And _
                                (strTaxCat <> Convert.ToString(myCODE_TAX_AUTH_RUL_ROW("TAX_CATEG_COD_6")) Or IsDBNull(myCODE_TAX_AUTH_RUL_ROW("TAX_CATEG_COD_6")) = True)) _
                        Then
                            ' A null bound means no bound.
                            If ((Information.IsDBNull(myCODE_TAX_AUTH_RUL_ROW("MIN_UNIT_TXBL_AMT")) = True OrElse dblTaxableAmt >= myCODE_TAX_AUTH_RUL_ROW("MIN_UNIT_TXBL_AMT")) And (IsDBNull(myCODE_TAX_AUTH_RUL_ROW("MAX_UNIT_TXBL_AMT")) = True OrElse dblTaxableAmt <= myCODE_TAX_AUTH_RUL_ROW("MAX_UNIT_TXBL_AMT"))) Then
                                ' Each tier adds its percent of the whole current base, not only
                                ' of the part above the threshold. With a base of 200, tier 1 over
                                ' 0 at 5% adds 10, tier 2 over 100 at 2% adds 4, and tier 3 over
                                ' 300 adds nothing, giving 14. A null threshold or percent raises
                                ' an error that ends in the handler.
                                If dblTaxableAmt > myCODE_TAX_AUTH_RUL_ROW("TAX_AMT_OVR_1") Then
                                    RunTtlTxChg = RunTtlTxChg + dblTaxableAmt * (myCODE_TAX_AUTH_RUL_ROW("TAX_PCT_1") * 0.01)
                                End If
                                If dblTaxableAmt > myCODE_TAX_AUTH_RUL_ROW("TAX_AMT_OVR_2") Then
                                    RunTtlTxChg = RunTtlTxChg + dblTaxableAmt * (myCODE_TAX_AUTH_RUL_ROW("TAX_PCT_2") * 0.01)
                                End If
                                If dblTaxableAmt > myCODE_TAX_AUTH_RUL_ROW("TAX_AMT_OVR_3") Then
                                    RunTtlTxChg = RunTtlTxChg + dblTaxableAmt * (myCODE_TAX_AUTH_RUL_ROW("TAX_PCT_3") * 0.01)
                                End If
                                ' When the rule is itself taxable, its tax is added to the base
                                ' for every following rule. For example, base 100 at 5% gives 5,
                                ' the base becomes 105, and a next rule at 2% gives 2.10.
                                If myCODE_TAX_AUTH_RUL_ROW("TAX_IS_TXBL") = "Y" Then dblTaxableAmt = dblTaxableAmt + RunTtlTxChg
                            End If
                        End If

                        ' ReDim Preserve may change only the last dimension, so columns are tax
                        ' lines. A column is added for every rule of every authority, whether or
                        ' not it matched, and a rule that did not apply gets an amount of 0.
                        ReDim Preserve arrTaxAmts(3, intTaxCnt)
                        If bolChgToNegVal = True Then RunTtlTxChg = RunTtlTxChg * -1
                        ' The Double is stored as text in the current culture, so 14 becomes "14"
                        ' and 2.1 becomes "2.1" in en-US; callers must parse it back.
                        arrTaxAmts(0, intTaxCnt) = RunTtlTxChg
                        arrTaxAmts(1, intTaxCnt) = myCODE_TAX_AUTH_RUL_ROW("AUTH_COD")
                        arrTaxAmts(2, intTaxCnt) = myCODE_TAX_AUTH_RUL_ROW("RUL_COD")
                        arrTaxAmts(3, intTaxCnt) = myCODE_TAX_AUTH_RUL_ROW("TAX_ACCT_NO")

                        If myCODE_TAX_AUTH_RUL_ROW("TAX_METH") = "S" Then
                            If ds_TAX_PRFX_VAL > "" Then
                                'get Specific Tax Account Number and if "AR Tax Accts" Number is different from main account then update Main Account with custpmer value
                                If intSubStart > intMainStart Then
                                    ' Mid is 1-based. With the main segment starting at 1 and the
                                    ' profit center at 5 with length 3, the result is the first
                                    ' four characters of the rule's account followed by characters
                                    ' 5 to 7 of the prefix.
                                    arrTaxAmts(3, intTaxCnt) = Mid(arrTaxAmts(3, intTaxCnt), intMainStart, intSubStart - intMainStart) & Mid(ds_TAX_PRFX_VAL, intSubStart, intSubLen)
                                Else : arrTaxAmts(3, intTaxCnt) = Mid(ds_TAX_PRFX_VAL, intSubStart, intMainStart - intSubStart) & Mid(arrTaxAmts(3, intTaxCnt), intMainStart, intMainLen)
                                End If
                            End If
                        End If

                        If myCODE_TAX_AUTH_RUL_ROW("TAX_METH") = "D" Then
                            If ds_TAX_PRFX_VAL > "" Then
                                If ds_TAX_PRFX_VAL = "PS_STR_CFG_PS" Then

                                End If
                            End If
                        End If


                        ' Resetting after each column keeps every amount limited to its own rule
                        ' rather than a running total across rules.
                        RunTtlTxChg = 0
                        intTaxCnt = intTaxCnt + 1
                    Next

                End If

            Next

        Else
            ' Only the amount of the single column is set; the code and account rows stay Nothing.
            ReDim Preserve arrTaxAmts(3, 0)
            arrTaxAmts(0, 0) = 0

        End If

        ' On the normal path the handler is re-pointed and the error block is jumped over, so
        ' err_CalcTaxAmts runs only after a real error.
        On Error GoTo err_CalcTaxAmts_Continue
        GoTo err_CalcTaxAmts_Continue

err_CalcTaxAmts:
        ' After an error, the result shrinks to the first column with its amount set to 0.
        ' Preserve keeps any codes that column already held.
        ReDim Preserve arrTaxAmts(3, 0)
        arrTaxAmts(0, 0) = 0

err_CalcTaxAmts_Continue:
        ' Assigning to the function name sets the return value while the cleanup below still runs.
        CalcTaxAmtsCP = arrTaxAmts

        sql_conn_ERP.Close()
        sql_conn.Close()
        sql_conn_ERP.Dispose()
        sql_conn.Dispose()
        sql_command.Dispose()
        sql_command_ERP.Dispose()
        ds_SY_COMP.Dispose()
        ds_AR_TAX_COD_AUTH.Dispose()
        ds_AR_TAX_ACCT.Dispose()
        ds.Dispose()
        sql_adapt.Dispose()
    End Function


    ''' <summary>
    ''' Reads the AR_COD row of type 'X' for the tax code. When tiers 2 to 5 all use flat rates, it
    ''' delegates to CalcTaxPBS_OnlyPctA; otherwise it calls CalcTaxPBS for tiers 1 to 5 in order,
    ''' each call appending to the same array. Each matching row restarts the array, so with several
    ''' rows the last decides the result.
    ''' </summary>
    Public Function CalcTaxAmtsPBS(ByVal dblTaxableAmt As Double, ByVal strTaxCode As String) As String(,)

        On Error GoTo err_CalcTaxAmts

        Dim sql_conn As SqlConnection
        Dim sql_conn_PBS As SqlConnection
        Dim sql_select As String
        Dim sql_command As SqlCommand
        Dim sql_command_PBS As SqlCommand
        Dim ds As New DataSet
        Dim sql_adapt As SqlDataAdapter
        Dim arrTaxAmts(,) As String
        Dim sql_conn_String As String
        Dim sql_conn_String_PBS As String

        sql_conn_String_PBS = "Data Source=" & System.Web.HttpContext.Current.Session("DBServer") & ";Initial Catalog=" & System.Web.HttpContext.Current.Session("SVDBName") & ";Persist Security Info=True;User ID=" & System.Web.HttpContext.Current.Session("DBUserName") & ";Password=" & System.Web.HttpContext.Current.Session("DBUserPassword")
        sql_conn_String = "Data Source=" & System.Web.HttpContext.Current.Session("DBServer") & ";Initial Catalog=" & System.Web.HttpContext.Current.Session("DBName") & ";Persist Security Info=True;User ID=" & System.Web.HttpContext.Current.Session("DBUserName") & ";Password=" & System.Web.HttpContext.Current.Session("DBUserPassword")
        sql_conn_PBS = New SqlConnection(sql_conn_String_PBS)
        sql_conn = New SqlConnection(sql_conn_String)
        sql_conn_PBS.Open()
        sql_conn.Open()

        sql_select = "select * from [ARCODS00] where COD_TYP = 'X' and AR_COD = @AR_COD"

        sql_command_PBS = New SqlCommand(sql_select, sql_conn_PBS)
        sql_command = New SqlCommand(sql_select, sql_conn)
        SetSqlParam(sql_command, "@AR_COD", strTaxCode)
        ds = New DataSet
        sql_adapt = New SqlDataAdapter(sql_command)
        sql_adapt.Fill(ds)
        If ds.Tables(0).Rows.Count > 0 Then
            Dim row As DataRow
            For Each row In ds.Tables(0).Rows
                ' Convert.ToString turns a null flag into "", so the IsDBNull checks are what let
                ' a null flag count as "N". Tier 1's flag is never read and is always treated as
                ' flat.
                If ((Convert.ToString(row("PCT_2_B_USAGE_FLG")) = "N" Or Information.IsDBNull(row("PCT_2_B_USAGE_FLG")) = True) And (Convert.ToString(row("PCT_3_B_USAGE_FLG")) = "N" Or Information.IsDBNull(row("PCT_3_B_USAGE_FLG")) = True) And (Convert.ToString(row("PCT_4_B_USAGE_FLG")) = "N" Or Information.IsDBNull(row("PCT_4_B_USAGE_FLG")) = True) And (Convert.ToString(row("PCT_5_B_USAGE_FLG")) = "N" Or Information.IsDBNull(row("PCT_5_B_USAGE_FLG")) = True)) Then
                    ' The helper re-reads the code row by strTaxCode itself and returns a new
                    ' array, replacing anything built for an earlier row.
                    arrTaxAmts = CalcTaxPBS_OnlyPctA(strTaxCode, dblTaxableAmt)

                Else

                    Dim sCalc_Usage_Flg As String
                    Dim sCalc_Tax_Acct_No As String


                    ' Seeding column 0 with a zero amount gives CalcTaxPBS an existing array to
                    ' take UBound of. Tier results therefore start in column 1, after this
                    ' placeholder.
                    ReDim Preserve arrTaxAmts(3, 0)
                    arrTaxAmts(0, 0) = 0

                    ' Tier 1 always uses the flat calculation. Its account is the four parts
                    ' joined in PC1, PC2, MAIN, SUB order, with no null check, unlike tiers 2 to
                    ' 5.
                    CalcTaxPBS(dblTaxableAmt, "N", row("PCT_1_A"), row("PCT_1_B"), row("PCT_1_A_AMT_OVER"), row("PCT_1_B_AMT_OVER"), row("TAX_ACCT_1_PC1") & row("TAX_ACCT_1_PC2") & row("TAX_ACCT_1_MAIN") & row("TAX_ACCT_1_SUB"), arrTaxAmts)

                    ' A null usage flag is treated as "N". A flag other than "N" or "Y" makes
                    ' CalcTaxPBS append nothing for that tier.
                    If Information.IsDBNull(row("PCT_2_B_USAGE_FLG")) = True Then sCalc_Usage_Flg = "N" Else sCalc_Usage_Flg = row("PCT_2_B_USAGE_FLG")
                    ' If any of the four account parts is null, the tier's account is left empty
                    ' rather than partly joined.
                    If Information.IsDBNull(row("TAX_ACCT_2_PC1")) = True Or Information.IsDBNull(row("TAX_ACCT_2_PC2")) = True Or Information.IsDBNull(row("TAX_ACCT_2_MAIN")) = True Or Information.IsDBNull(row("TAX_ACCT_2_SUB")) = True Then
                        sCalc_Tax_Acct_No = ""
                    Else : sCalc_Tax_Acct_No = row("TAX_ACCT_2_PC1") & row("TAX_ACCT_2_PC2") & row("TAX_ACCT_2_MAIN") & row("TAX_ACCT_2_SUB")
                    End If
                    ' Rates and thresholds are converted to Double when passed. A null one fails
                    ' here, and the handler returns a single zero-amount column; errors inside
                    ' CalcTaxPBS itself are resumed there instead.
                    CalcTaxPBS(dblTaxableAmt, sCalc_Usage_Flg, row("PCT_2_A"), row("PCT_2_B"), row("PCT_2_A_AMT_OVER"), row("PCT_2_B_AMT_OVER"), sCalc_Tax_Acct_No, arrTaxAmts)

                    If Information.IsDBNull(row("PCT_3_B_USAGE_FLG")) = True Then sCalc_Usage_Flg = "N" Else sCalc_Usage_Flg = row("PCT_3_B_USAGE_FLG")
                    If Information.IsDBNull(row("TAX_ACCT_3_PC1")) = True Or Information.IsDBNull(row("TAX_ACCT_3_PC2")) = True Or Information.IsDBNull(row("TAX_ACCT_3_MAIN")) = True Or Information.IsDBNull(row("TAX_ACCT_3_SUB")) = True Then
                        sCalc_Tax_Acct_No = ""
                    Else : sCalc_Tax_Acct_No = row("TAX_ACCT_3_PC1") & row("TAX_ACCT_3_PC2") & row("TAX_ACCT_3_MAIN") & row("TAX_ACCT_3_SUB")
                    End If
                    CalcTaxPBS(dblTaxableAmt, sCalc_Usage_Flg, row("PCT_3_A"), row("PCT_3_B"), row("PCT_3_A_AMT_OVER"), row("PCT_3_B_AMT_OVER"), sCalc_Tax_Acct_No, arrTaxAmts)

                    If Information.IsDBNull(row("PCT_4_B_USAGE_FLG")) = True Then sCalc_Usage_Flg = "N" Else sCalc_Usage_Flg = row("PCT_4_B_USAGE_FLG")
                    If Information.IsDBNull(row("TAX_ACCT_4_PC1")) = True Or Information.IsDBNull(row("TAX_ACCT_4_PC2")) = True Or Information.IsDBNull(row("TAX_ACCT_4_MAIN")) = True Or Information.IsDBNull(row("TAX_ACCT_4_SUB")) = True Then
                        sCalc_Tax_Acct_No = ""
                    Else : sCalc_Tax_Acct_No = row("TAX_ACCT_4_PC1") & row("TAX_ACCT_4_PC2") & row("TAX_ACCT_4_MAIN") & row("TAX_ACCT_4_SUB")
                    End If
                    CalcTaxPBS(dblTaxableAmt, sCalc_Usage_Flg, row("PCT_4_A"), row("PCT_4_B"), row("PCT_4_A_AMT_OVER"), row("PCT_4_B_AMT_OVER"), sCalc_Tax_Acct_No, arrTaxAmts)

                    If Information.IsDBNull(row("PCT_5_B_USAGE_FLG")) = True Then sCalc_Usage_Flg = "N" Else sCalc_Usage_Flg = row("PCT_5_B_USAGE_FLG")
                    If Information.IsDBNull(row("TAX_ACCT_5_PC1")) = True Or Information.IsDBNull(row("TAX_ACCT_5_PC2")) = True Or Information.IsDBNull(row("TAX_ACCT_5_MAIN")) = True Or Information.IsDBNull(row("TAX_ACCT_5_SUB")) = True Then
                        sCalc_Tax_Acct_No = ""
                    Else : sCalc_Tax_Acct_No = row("TAX_ACCT_5_PC1") & row("TAX_ACCT_5_PC2") & row("TAX_ACCT_5_MAIN") & row("TAX_ACCT_5_SUB")
                    End If
                    CalcTaxPBS(dblTaxableAmt, sCalc_Usage_Flg, row("PCT_5_A"), row("PCT_5_B"), row("PCT_5_A_AMT_OVER"), row("PCT_5_B_AMT_OVER"), sCalc_Tax_Acct_No, arrTaxAmts)

                End If
            Next

        Else
            ' An unknown tax code yields one zero-amount column with the code and account rows
            ' left as Nothing.
            ReDim Preserve arrTaxAmts(3, 0)
            arrTaxAmts(0, 0) = 0

        End If

        ' As in the "CP" path, the handler is re-pointed and the error block skipped unless an
        ' error actually occurred.
        On Error GoTo err_CalcTaxAmts_Continue
        GoTo err_CalcTaxAmts_Continue

err_CalcTaxAmts:
        ' After an error, only the first column survives, with its amount set to 0.
        ReDim Preserve arrTaxAmts(3, 0)
        arrTaxAmts(0, 0) = 0

err_CalcTaxAmts_Continue:
        CalcTaxAmtsPBS = arrTaxAmts

        ' sql_conn_PBS and sql_command_PBS are released along with the connection that the query
        ' actually used.
        sql_conn_PBS.Close()
        sql_conn.Close()
        sql_conn_PBS.Dispose()
        sql_conn.Dispose()
        sql_command_PBS.Dispose()
        sql_command.Dispose()
        ds.Dispose()
        sql_adapt.Dispose()

    End Function

    '****************************************************************************************************
    Public Function CalcTaxPBS_OnlyPctA(ByVal strTaxCode As String, ByVal dblTaxableAmt As Double) As String(,)

        ' Builds five columns for one tax code, one per tier. Each tier applies its A rate to the
        ' part of the amount above its A threshold, rounded to two decimals. Rows 1 and 2 are
        ' empty and row 3 holds the tier's joined account. The B rates and thresholds are ignored.
        Dim sql_conn As SqlConnection
        Dim sql_conn_PBS As SqlConnection
        Dim sql_select As String
        Dim sql_command As SqlCommand
        Dim sql_command_PBS As SqlCommand
        Dim ds As New DataSet
        Dim sql_adapt As SqlDataAdapter
        Dim arrTaxAmts(,) As String
        Dim strConn As String
        Dim strCalcTaxAcct As String
        Dim bolChgToNegVal As Boolean
        Dim taxAmt As Double
        Dim intTaxCnt As Integer

        ' Only the DBName database is queried here, the same one CalcTaxAmtsPBS used for its
        ' lookup.
        strConn = "Data Source=" & System.Web.HttpContext.Current.Session("DBServer") & ";Initial Catalog=" & System.Web.HttpContext.Current.Session("DBName") & ";Persist Security Info=True;User ID=" & System.Web.HttpContext.Current.Session("DBUserName") & ";Password=" & System.Web.HttpContext.Current.Session("DBUserPassword")

        sql_conn = New SqlConnection(strConn)
        sql_conn.Open()

        sql_select = "select * from [ARCODS00] where COD_TYP = 'X' and AR_COD = @AR_COD"

        sql_command = New SqlCommand(sql_select, sql_conn)
        SetSqlParam(sql_command, "@AR_COD", strTaxCode)
        ds = New DataSet
        sql_adapt = New SqlDataAdapter(sql_command)
        sql_adapt.Fill(ds)

        If ds.Tables(0).Rows.Count > 0 Then
            Dim row As DataRow
            For Each row In ds.Tables(0).Rows
                ' On Error Resume Next stays in force for the rest of the method, so a failing
                ' statement is skipped instead of ending the call. taxAmt is reset after each tier,
                ' so a tier whose calculation fails (a null rate or threshold) stores 0.
                On Error Resume Next
                ' The sign is handled as in the other paths: the tiers are computed on the
                ' absolute amount and each stored value is negated.
                If dblTaxableAmt < 0 Then
                    bolChgToNegVal = True
                    dblTaxableAmt = dblTaxableAmt * -1
                Else : bolChgToNegVal = False
                End If
                ReDim Preserve arrTaxAmts(3, 0)
                arrTaxAmts(0, 0) = 0
                ' For example, 250 with PCT_1_A 6 over 0 gives 15.00, and PCT_2_A 2 over 100 gives
                ' 0.02 × 150 = 3.00. An amount at or below a threshold stores 0.
                If dblTaxableAmt > row("PCT_1_A_AMT_OVER") Then
                    ' Math.Round with two digits rounds halves to even, so a raw 0.125 becomes
                    ' 0.12.
                    taxAmt = Math.Round((row("PCT_1_A") * 0.01 * (dblTaxableAmt - row("PCT_1_A_AMT_OVER"))), 2)
                Else : taxAmt = 0
                End If
                ReDim Preserve arrTaxAmts(3, intTaxCnt)
                If bolChgToNegVal = True Then taxAmt = taxAmt * -1
                arrTaxAmts(0, intTaxCnt) = taxAmt
                arrTaxAmts(1, intTaxCnt) = ""
                arrTaxAmts(2, intTaxCnt) = ""
                ' The account parts are joined in PC1, PC2, MAIN, SUB order with no null checks
                ' here.
                arrTaxAmts(3, intTaxCnt) = row("TAX_ACCT_1_PC1") & row("TAX_ACCT_1_PC2") & row("TAX_ACCT_1_MAIN") & row("TAX_ACCT_1_SUB")
                ' Clearing taxAmt before the next tier makes a failed tier calculation store 0
                ' instead of the previous tier's amount.
                taxAmt = 0
                intTaxCnt = intTaxCnt + 1

                If dblTaxableAmt > row("PCT_2_A_AMT_OVER") Then
                    taxAmt = Math.Round((row("PCT_2_A") * 0.01 * (dblTaxableAmt - row("PCT_2_A_AMT_OVER"))), 2)
                Else : taxAmt = 0
                End If
                ReDim Preserve arrTaxAmts(3, intTaxCnt)
                If bolChgToNegVal = True Then taxAmt = taxAmt * -1
                arrTaxAmts(0, intTaxCnt) = taxAmt
                arrTaxAmts(1, intTaxCnt) = ""
                arrTaxAmts(2, intTaxCnt) = ""
                arrTaxAmts(3, intTaxCnt) = row("TAX_ACCT_2_PC1") & row("TAX_ACCT_2_PC2") & row("TAX_ACCT_2_MAIN") & row("TAX_ACCT_2_SUB")
                taxAmt = 0
                intTaxCnt = intTaxCnt + 1

                If dblTaxableAmt > row("PCT_3_A_AMT_OVER") Then
                    taxAmt = Math.Round((row("PCT_3_A") * 0.01 * (dblTaxableAmt - row("PCT_3_A_AMT_OVER"))), 2)
                Else : taxAmt = 0
                End If
                ReDim Preserve arrTaxAmts(3, intTaxCnt)
                If bolChgToNegVal = True Then taxAmt = taxAmt * -1
                arrTaxAmts(0, intTaxCnt) = taxAmt
                arrTaxAmts(1, intTaxCnt) = ""
                arrTaxAmts(2, intTaxCnt) = ""
                arrTaxAmts(3, intTaxCnt) = row("TAX_ACCT_3_PC1") & row("TAX_ACCT_3_PC2") & row("TAX_ACCT_3_MAIN") & row("TAX_ACCT_3_SUB")
                taxAmt = 0
                intTaxCnt = intTaxCnt + 1

                If dblTaxableAmt > row("PCT_4_A_AMT_OVER") Then
                    taxAmt = Math.Round((row("PCT_4_A") * 0.01 * (dblTaxableAmt - row("PCT_4_A_AMT_OVER"))), 2)
                Else : taxAmt = 0
                End If
                ReDim Preserve arrTaxAmts(3, intTaxCnt)
                If bolChgToNegVal = True Then taxAmt = taxAmt * -1
                arrTaxAmts(0, intTaxCnt) = taxAmt
                arrTaxAmts(1, intTaxCnt) = ""
                arrTaxAmts(2, intTaxCnt) = ""
                arrTaxAmts(3, intTaxCnt) = row("TAX_ACCT_4_PC1") & row("TAX_ACCT_4_PC2") & row("TAX_ACCT_4_MAIN") & row("TAX_ACCT_4_SUB")
                taxAmt = 0
                intTaxCnt = intTaxCnt + 1

                If dblTaxableAmt > row("PCT_5_A_AMT_OVER") Then
                    taxAmt = Math.Round((row("PCT_5_A") * 0.01 * (dblTaxableAmt - row("PCT_5_A_AMT_OVER"))), 2)
                Else : taxAmt = 0
                End If
                ReDim Preserve arrTaxAmts(3, intTaxCnt)
                If bolChgToNegVal = True Then taxAmt = taxAmt * -1
                arrTaxAmts(0, intTaxCnt) = taxAmt
                arrTaxAmts(1, intTaxCnt) = ""
                arrTaxAmts(2, intTaxCnt) = ""
                arrTaxAmts(3, intTaxCnt) = row("TAX_ACCT_5_PC1") & row("TAX_ACCT_5_PC2") & row("TAX_ACCT_5_MAIN") & row("TAX_ACCT_5_SUB")
                taxAmt = 0
                intTaxCnt = intTaxCnt + 1

            Next

        Else
            ReDim Preserve arrTaxAmts(3, 0)
            arrTaxAmts(0, 0) = 0

        End If

        sql_conn.Close()
        sql_conn.Dispose()
        sql_command.Dispose()
        ds.Dispose()
        sql_adapt.Dispose()

        ' The array holds the five tier columns of the code row, or one zero column when the code
        ' was not found.
        Return arrTaxAmts

    End Function


    ''' <summary>
    ''' Appends one column to strTaxAmts when CALC_USAGE_FLG is "N" or "Y", and nothing for any
    ''' other flag. "N" applies the A rate above the A threshold; "Y" switches to the B rate above
    ''' the B threshold. The array is ByRef and must already hold at least one column. On Error
    ''' Resume Next skips failing statements rather than raising them to the caller.
    ''' </summary>
    Public Sub CalcTaxPBS(ByVal dblTaxableAmt As Double, ByVal CALC_USAGE_FLG As String, ByVal CALC_TAX_PCT_A As Double, ByVal CALC_TAX_PCT_B As Double _
            , ByVal CALC_TAX_PCT_A_AMT_OVER As Double, ByVal CALC_TAX_PCT_B_AMT_OVER As Double, ByVal CALC_TAX_ACCT_NO As String, ByRef strTaxAmts(,) As String)
        On Error Resume Next
        Dim TaxAmt As Double
        Dim taxAmtCnt As Integer
        Dim bolChgToNegVal As Boolean

        If dblTaxableAmt < 0 Then
            bolChgToNegVal = True
            dblTaxableAmt = dblTaxableAmt * -1
        Else : bolChgToNegVal = False
        End If

        ' UBound of the second dimension plus one is the next free column, so each call appends
        ' after whatever the caller or earlier calls stored.
        taxAmtCnt = UBound(strTaxAmts, 2) + 1

        If CALC_USAGE_FLG = "N" Then

            ' For example, 200 with an A rate of 5 over 100 gives 0.05 × 100 = 5.00. The B rate
            ' and threshold play no part under flag "N".
            If dblTaxableAmt > CALC_TAX_PCT_A_AMT_OVER Then
                TaxAmt = Math.Round((CALC_TAX_PCT_A * 0.01) * (dblTaxableAmt - CALC_TAX_PCT_A_AMT_OVER), 2)
            Else : TaxAmt = 0
            End If
            ReDim Preserve strTaxAmts(3, taxAmtCnt)
            If bolChgToNegVal = True Then TaxAmt = TaxAmt * -1
            strTaxAmts(0, taxAmtCnt) = TaxAmt
            strTaxAmts(1, taxAmtCnt) = ""
            strTaxAmts(2, taxAmtCnt) = ""
            strTaxAmts(3, taxAmtCnt) = CALC_TAX_ACCT_NO
            taxAmtCnt = taxAmtCnt + 1
        End If

        If CALC_USAGE_FLG = "Y" Then
            ' Flag "Y" up to and including the B threshold applies only the A rate to the amount
            ' above the A threshold, or 0 when the amount does not exceed it.
            If dblTaxableAmt <= CALC_TAX_PCT_B_AMT_OVER Then
                If dblTaxableAmt > CALC_TAX_PCT_A_AMT_OVER Then TaxAmt = Math.Round((CALC_TAX_PCT_A * 0.01) * (dblTaxableAmt - CALC_TAX_PCT_A_AMT_OVER), 2)
                ReDim Preserve strTaxAmts(3, taxAmtCnt)
                If bolChgToNegVal = True Then TaxAmt = TaxAmt * -1
                strTaxAmts(0, taxAmtCnt) = TaxAmt
                strTaxAmts(1, taxAmtCnt) = ""
                strTaxAmts(2, taxAmtCnt) = ""
                strTaxAmts(3, taxAmtCnt) = CALC_TAX_ACCT_NO
                TaxAmt = 0
                taxAmtCnt = taxAmtCnt + 1
            Else
                ' Above the B threshold, the A rate covers the band between the thresholds and the
                ' B rate covers the excess. The sum is in percent units, rounded to a whole
                ' number, then scaled by 0.01, which rounds to cents. For example, A 5% over 0, B
                ' 3% over 1000 and 1500.25 give 5000 + 1500.75 = 6500.75, rounded to 6501, stored
                ' as 65.01.
                TaxAmt = Math.Round(((CALC_TAX_PCT_B_AMT_OVER - CALC_TAX_PCT_A_AMT_OVER) * CALC_TAX_PCT_A) + (CALC_TAX_PCT_B * (dblTaxableAmt - CALC_TAX_PCT_B_AMT_OVER))) * 0.01
                ReDim Preserve strTaxAmts(3, taxAmtCnt)
                If bolChgToNegVal = True Then TaxAmt = TaxAmt * -1
                strTaxAmts(0, taxAmtCnt) = TaxAmt
                strTaxAmts(1, taxAmtCnt) = ""
                strTaxAmts(2, taxAmtCnt) = ""
                strTaxAmts(3, taxAmtCnt) = CALC_TAX_ACCT_NO
                TaxAmt = 0
                taxAmtCnt = taxAmtCnt + 1
            End If
        End If

    End Sub


    ''' <summary>
    ''' Null and DBNull become "" through Convert.ToString. HtmlEncode then escapes characters such
    ''' as &lt;, &gt; and &amp;, so "A&amp;B &lt;Co&gt;" becomes "A&amp;amp;B &amp;lt;Co&amp;gt;"
    ''' and database text shows as text, not markup.
    ''' </summary>
    Private Function HtmlText(ByVal objValue As Object) As String
        Return System.Web.HttpUtility.HtmlEncode(Convert.ToString(objValue))
    End Function


    ''' <summary>
    ''' Adds the parameter only the first time a name is used and afterwards overwrites its value,
    ''' so a command reused across queries never gets a duplicate name. Every value is sent as a
    ''' string: a task sequence 3 goes as "3", and Nothing or DBNull go as "" rather than SQL NULL.
    ''' </summary>
    Private Sub SetSqlParam(ByVal cmd As SqlCommand, ByVal strName As String, ByVal objValue As Object)
        Dim strValue As String = Convert.ToString(objValue)
        If cmd.Parameters.Contains(strName) Then
            cmd.Parameters(strName).Value = strValue
        Else
            cmd.Parameters.AddWithValue(strName, strValue)
        End If
    End Sub

End Module
