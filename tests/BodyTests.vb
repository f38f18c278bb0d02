' Jobs 1 and 2: the work-order body, for print and for e-mail, and the rules they rest on.
<Collection("StandIn")>
Public Class BodyTests

    ''' <summary>
    ''' These are arbitrary bytes stored as SIG_IMAGE. The tests only compare their base64 form, in
    ''' the data URI or in the session.
    ''' </summary>
    Private Shared ReadOnly Signature As Byte() = {&H89, &H50, &H4E, &H47, 1, 2, 3}

    ''' <summary>
    ''' Lines are joined with CRLF, the line ending the example also hands BuildEmailBody. The
    ''' expected bodies in EmailBodyOnPBS and CompanyAddress2Line show the lines come out
    ''' concatenated with no separator.
    ''' </summary>
    Private Shared Function Layout(ParamArray lines As String()) As String
        Return String.Join(vbCrLf, lines)
    End Function

    ''' <summary>
    ''' Work order 1001 matches the session's WO_NO=1001 set by NewRequest. Its CUSTOMER C1 and
    ''' ADDRESS_ID A1 are what the equipment, service-address and customer rows key on. It must run
    ''' after NewRequest, because Insert uses the Sv catalog that NewRequest sets.
    ''' </summary>
    Private Shared Sub WorkOrder()
        Insert(Sv, "WORK_ORDER", "WORK_ORDER_NO", "1001", "CUSTOMER", "C1", "ADDRESS_ID", "A1", "OPEN_DATE", "2026-03-01",
               "SVC_ADDR_1", "1 Main St", "SVC_CITY", "Springfield", "SVC_STATE", "IL", "SVC_ZIP_CODE", "62701")
    End Sub

    ''' <summary>
    ''' Writes the company row in the ERP table read on the CP platform. ADRS_2 is the one field the
    ''' address-line test varies.
    ''' </summary>
    Private Shared Sub CompanyCP(address2 As String)
        Insert(Erp, "SY_COMP", "KEY_ID", "1", "ADRS_1", "5 Oak", "ADRS_2", address2, "CITY", "Town", "STATE", "IL", "ZIP_COD", "60000",
               "PHONE_1", "555-0100", "EMAIL_ADRS_1", "office@acme.test")
    End Sub

    ''' <summary>
    ''' Several worked results are checked. The part line is 2.5 × 12.4 = 31.00. Taxes and total
    ''' print exactly as passed (8.25, 108.25), not computed from the lines. The customer name is
    ''' HTML-escaped, and the city line comes from AR_CUST (62702), not the service address (62701).
    ''' 2020-05-04 prints as 5/4/2020 in NewRequest's en-US culture, and the company name comes from
    ''' the session's CompanyName.
    ''' </summary>
    <Fact>
    Public Sub PrintBodyOnCP()
        NewRequest("CP")
        WorkOrder()
        Insert(Sv, "WO_TASK", "WORK_ORDER_NO", "1001", "NAME", "Boiler", "MODEL", "B-200", "SERIAL_NO", "SN9")
        Insert(Sv, "CUST_EQUIPMENT", "CUSTOMER", "C1", "ADDRESS_ID", "A1", "MODEL_ID", "B-200", "SERIAL_NO", "SN9", "INSTALL_DATE", "2020-05-04")
        Insert(Sv, "SVC_ADDRESS", "CUSTOMER", "C1", "ADDRESS_ID", "A1", "CONTACT_1", "Lee")
        Insert(Sv, "WO_PARTS", "WORK_ORDER_NO", "1001", "Qty_Used", 2.5, "Qty_Unit", "BOX", "Item_No", "P-1", "Description", "Gasket", "Unit_Price", 12.4)
        Insert(Sv, "WO_SIGNATURES", "WORK_ORDER_NO", "1001", "DATE", "2026-03-02", "NAME", "Pat Doe", "SIG_IMAGE", Signature)
        Insert(Erp, "AR_CUST", "CUST_NO", "C1", "NAM", "Smith & <Sons>", "CITY", "Springfield", "STATE", "IL", "ZIP_COD", "62702")
        CompanyCP("Suite 9")

        Dim body = BuildEmailBody(Layout("<h1>#WONO# #CUSTNAME# #CUSTCITYSTZIP#</h1>", "#PARTS#", "#TOTALCHGS#",
            "<p>#SITEADDRESS1# #EQPMODEL# #EQPINSTALLDATE# #SITECONTACT1# #SIGNAME#</p>",
            "<p>#COMPANYNAME# #COMPANYADDR1# #COMPANYADDR2# #COMPANYEMAIL#</p>", "#SIGIMAGE#"), False, 8.25, 108.25)

        Assert.Contains("<h1>1001 Smith &amp; &lt;Sons&gt; Springfield, IL 62702</h1>", body)
        Assert.Contains("<td>2.5</td> <td>BOX</td> <td>P-1</td> <td>Gasket</td> <td style=""text-align: right;"">31.00</td>", body)
        Assert.Contains("<td>Taxes</td> <td style=""text-align: right;"">8.25</td>", body)
        Assert.Contains("<td>Total</td> <td style=""text-align: right;"">108.25</td>", body)
        Assert.Contains("<p>1 Main St B-200 5/4/2020 Lee Pat Doe</p>", body)
        Assert.Contains("<p>Acme Service 5 Oak Suite 9 office@acme.test</p>", body)
        Assert.EndsWith("<img src=""data:image/png;base64," & Convert.ToBase64String(Signature) & """>", body)
        Assert.Null(HttpContext.Current.Session("Base64SigImage"))
    End Sub

    ''' <summary>
    ''' On PBS, the customer comes from CUSFIL00 and the company from COMPFI00. In e-mail mode the
    ''' image is referenced as cid:SigImage and its base64 goes into the session key Base64SigImage
    ''' instead of the body.
    ''' </summary>
    <Fact>
    Public Sub EmailBodyOnPBS()
        NewRequest("PBS")
        WorkOrder()
        Insert(Sv, "WO_SIGNATURES", "WORK_ORDER_NO", "1001", "NAME", "Pat Doe", "SIG_IMAGE", Signature)
        Insert(Erp, "CUSFIL00", "CUST_NO", "C1", "CUST_NAM", "Jones Ltd", "CITY", "Dover", "STATE", "DE", "ZIPCODE", "19901", "PRIMARY_PHONE", "555-0199")
        Insert(Erp, "COMPFI00", "COMP_FIL_KEY", "1", "COMP_ADDR_LIN_1", "7 Pine", "COMP_ADDR_LIN_2", "Unit 2", "COMP_PHONE_NO", "555-0111")

        Dim body = BuildEmailBody(Layout("<p>#CUSTNAME# #CUSTCITYSTZIP# #CUSTPHONE1#</p>", "<p>#COMPANYADDR1# #COMPANYADDR2# #COMPANYPHONE#</p>", "#SIGIMAGE#"), True, 0, 0)

        Assert.Equal("<p>Jones Ltd Dover, DE 19901 555-0199</p><p>7 Pine Unit 2 555-0111</p><img src=""cid:SigImage"">", body)
        Assert.Equal(Convert.ToBase64String(Signature), HttpContext.Current.Session("Base64SigImage"))
    End Sub

    ''' <summary>
    ''' Parts, labor and misc charges must all share one table, so "&lt;table" occurs exactly once.
    ''' Labor is 2 h × 50 = 100.00, and 1234.5 prints with a thousands separator as 1,234.50. A
    ''' charge row with no Amount is left out, and the table is closed before the next layout line.
    ''' </summary>
    <Fact>
    Public Sub ChargeSectionsShareOneTable_ClosedBeforeTheNextLine()
        NewRequest("CP")
        WorkOrder()
        Insert(Sv, "WO_PARTS", "WORK_ORDER_NO", "1001", "Qty_Used", 1, "Item_No", "P-1", "Description", "Valve", "Unit_Price", 10)
        Insert(Sv, "WO_LABOR", "WORK_ORDER_NO", "1001", "TASK_SEQ_NO", 1, "LBR_SEQ_NO", 1, "Hours_To_Bill", 2, "Tech_ID", "T7", "Hourly_Price", 50)
        Insert(Sv, "WO_ADDL_CHG", "WORK_ORDER_NO", "1001", "Description", "Trip", "Amount", 1234.5)
        Insert(Sv, "WO_ADDL_CHG", "WORK_ORDER_NO", "1001", "Description", "Unpriced")

        Dim body = BuildEmailBody(Layout("#PARTS#", "#LABOR#", "#MISCCHGS#", "#TOTALCHGS#", "<p>after</p>"), False, 1, 2)

        Assert.Single(body.Split({"<table"}, StringSplitOptions.None).Skip(1))
        ' A part with no Qty_Unit shows EACH, and labor with no Work_Description shows Service
        ' Labor.
        Assert.Contains("<td>1</td> <td>EACH</td> <td>P-1</td> <td>Valve</td> <td style=""text-align: right;"">10.00</td>", body)
        Assert.Contains("<td>2</td> <td>HOURS</td> <td>T7</td> <td>Service Labor</td> <td style=""text-align: right;"">100.00</td>", body)
        Assert.Contains("<td>Trip</td> <td style=""text-align: right;"">1,234.50</td>", body)
        Assert.DoesNotContain("Unpriced", body)
        Assert.EndsWith("</tr> </tbody> </table> <p>after</p>", body)
    End Sub

    ''' <summary>
    ''' The NOPRICE placeholders drop the price header and every right-aligned price cell. A misc
    ''' charge fills only its description column, behind three blank cells.
    ''' </summary>
    <Fact>
    Public Sub NoPriceForms_LeaveOutThePriceColumn()
        NewRequest("CP")
        WorkOrder()
        Insert(Sv, "WO_PARTS", "WORK_ORDER_NO", "1001", "Qty_Used", 1, "Qty_Unit", "BOX", "Item_No", "P-1", "Description", "Valve", "Unit_Price", 10)
        Insert(Sv, "WO_LABOR", "WORK_ORDER_NO", "1001", "TASK_SEQ_NO", 1, "LBR_SEQ_NO", 1, "Hours_To_Bill", 2, "Tech_ID", "T7",
               "Qty_Unit", "HR", "Work_Description", "Repair", "Hourly_Price", 50)
        Insert(Sv, "WO_ADDL_CHG", "WORK_ORDER_NO", "1001", "Description", "Trip", "Amount", 30)

        Dim body = BuildEmailBody(Layout("#PARTSNOPRICE#", "#LABORNOPRICE#", "#MISCCHGSNOPRICE#", ""), False, 0, 0)

        Assert.DoesNotContain("Extended price", body)
        Assert.DoesNotContain("text-align: right", body)
        Assert.Contains("<td>1</td> <td>BOX</td> <td>P-1</td> <td>Valve</td> </tr>", body)
        ' Labor shows HOURS even though this row's Qty_Unit is HR.
        Assert.Contains("<td>2</td> <td>HOURS</td> <td>T7</td> <td>Repair</td> </tr>", body)
        Assert.Contains("<td> </td> <td> </td> <td> </td> <td>Trip</td> </tr>", body)
    End Sub

    ''' <summary>
    ''' The filters are checked per section. WONOTES keeps only PRT_ON_WO = Y, NOTES only
    ''' PRT_ON_INVOICE = Y, and EQPTASKWONOTES only task notes with PRT_ON_WO = Y. A note with
    ''' neither flag prints nowhere.
    ''' </summary>
    <Fact>
    Public Sub NotesPrintOnlyWhenFlaggedY()
        NewRequest("CP")
        WorkOrder()
        Insert(Sv, "WO_NOTES", "WORK_ORDER_NO", "1001", "NOTE_ID", 1, "RAW_TEXT", "for the order & crew", "PRT_ON_WO", "Y", "PRT_ON_INVOICE", "N")
        Insert(Sv, "WO_NOTES", "WORK_ORDER_NO", "1001", "NOTE_ID", 2, "RAW_TEXT", "for the invoice", "PRT_ON_WO", "N", "PRT_ON_INVOICE", "Y")
        Insert(Sv, "WO_NOTES", "WORK_ORDER_NO", "1001", "NOTE_ID", 3, "RAW_TEXT", "unflagged")
        Insert(Sv, "WO_TASK_NOTES", "WORK_ORDER_NO", "1001", "NOTE_ID", 1, "RAW_TEXT", "task shown", "PRT_ON_WO", "Y")
        Insert(Sv, "WO_TASK_NOTES", "WORK_ORDER_NO", "1001", "NOTE_ID", 2, "RAW_TEXT", "task hidden", "PRT_ON_WO", "N")

        ' Each section ends with "<br> ", so three sections split into four parts, the last one
        ' empty.
        Dim sections = BuildEmailBody(Layout("#WONOTES#", "#NOTES#", "#EQPTASKWONOTES#"), False, 0, 0).Split({"<br> "}, StringSplitOptions.None)

        Assert.Equal(4, sections.Length)
        Assert.Contains("for the order &amp; crew</pre>", sections(0))
        Assert.DoesNotContain("for the invoice", sections(0))
        Assert.Contains("for the invoice", sections(1))
        Assert.DoesNotContain("for the order", sections(1))
        Assert.Contains("task shown", sections(2))
        Assert.DoesNotContain("task hidden", sections(2))
        Assert.DoesNotContain("unflagged", String.Concat(sections))
    End Sub

    ''' <summary>
    ''' Only labor notes matching the labor row's TASK_SEQ_NO and LBR_SEQ_NO and flagged
    ''' PRT_ON_INVOICE = Y appear. Each shows as an extra row with the text in the fourth column.
    ''' The plain #LABOR# placeholder shows none of them.
    ''' </summary>
    <Fact>
    Public Sub LaborWithNotes_AddsTheLaborRowsInvoiceNotes()
        NewRequest("CP")
        WorkOrder()
        Insert(Sv, "WO_LABOR", "WORK_ORDER_NO", "1001", "TASK_SEQ_NO", 1, "LBR_SEQ_NO", 1, "Hours_To_Bill", 1, "Tech_ID", "T7", "Hourly_Price", 50)
        Insert(Sv, "WO_LABOR_NOTES", "WORK_ORDER_NO", "1001", "TASK_SEQ_NO", 1, "LBR_SEQ_NO", 1, "RAW_TEXT", "valve replaced", "PRT_ON_INVOICE", "Y")
        Insert(Sv, "WO_LABOR_NOTES", "WORK_ORDER_NO", "1001", "TASK_SEQ_NO", 1, "LBR_SEQ_NO", 1, "RAW_TEXT", "internal", "PRT_ON_INVOICE", "N")
        Insert(Sv, "WO_LABOR_NOTES", "WORK_ORDER_NO", "1001", "TASK_SEQ_NO", 1, "LBR_SEQ_NO", 2, "RAW_TEXT", "other labor", "PRT_ON_INVOICE", "Y")

        Dim body = BuildEmailBody(Layout("#LABORWITHNOTES#", "#WONO#"), False, 0, 0)

        Assert.Contains("<tr> <td> </td> <td> </td> <td> </td> <td><pre style='font-size: 100%; font-family: ""Times New Roman"", Times, serif; white-space: pre-wrap;'>valve replaced</pre></td> <td> </td> </tr>", body)
        Assert.DoesNotContain("internal", body)
        Assert.DoesNotContain("other labor", body)
        Assert.DoesNotContain("valve replaced", BuildEmailBody(Layout("#LABOR#", ""), False, 0, 0))
    End Sub

    ''' <summary>
    ''' A signature row without an image makes #SIGIMAGE# expand to nothing. It also clears a
    ''' Base64SigImage left in the session, even in e-mail mode.
    ''' </summary>
    <Fact>
    Public Sub MissingSignatureImage_PrintsNoImageAndClearsTheSession()
        NewRequest("CP")
        WorkOrder()
        Insert(Sv, "WO_SIGNATURES", "WORK_ORDER_NO", "1001", "NAME", "Pat Doe")
        HttpContext.Current.Session("Base64SigImage") = "left from an earlier call"

        Dim body = BuildEmailBody(Layout("<p>#SIGNAME#</p>", "#SIGIMAGE#"), True, 0, 0)

        Assert.Equal("<p>Pat Doe</p>", body)
        Assert.Null(HttpContext.Current.Session("Base64SigImage"))
    End Sub

    ''' <summary>
    ''' Each NewRequest gives fresh catalogs, so the second company row does not meet the first.
    ''' With an empty ADRS_2, a line holding only #COMPANYADDR2# is dropped entirely, while a line
    ''' with other text keeps it as blank ("5 Oak ").
    ''' </summary>
    <Fact>
    Public Sub CompanyAddress2Line_IsDroppedOnlyWhenEmpty()
        Dim lines = Layout("<p>#COMPANYADDR2#</p>", "<p>#COMPANYADDR1# #COMPANYADDR2#</p>")
        NewRequest("CP")
        WorkOrder()
        CompanyCP("")
        Assert.Equal("<p>5 Oak </p>", BuildEmailBody(lines, False, 0, 0))

        NewRequest("CP")
        WorkOrder()
        CompanyCP("Suite 9")
        Assert.Equal("<p>Suite 9</p><p>5 Oak Suite 9</p>", BuildEmailBody(lines, False, 0, 0))
    End Sub

End Class
