' Calculates sales tax for one invoice through the AvalaraAvaTax client and writes the results
' back to the invoice. calculateTaxesAvalara loads the header, origin and client addresses, and
' detail lines. It tags each expense, labor row and qualifying manual line with a tax code, key
' and tax address, then sends the assembled invoice object in one request. On a clean response it
' replaces the invoice's stored tax rows, totals tax per line and per invoice, and recalculates
' amounts. Every stored procedure call goes through the shared DAL `d`, so each call clears its
' parameters first.
Imports com.TheSilentGroup.Fluorine
Imports System.Security.Cryptography
Imports System.Web
Imports PreMailer.Net
Imports System.Runtime.InteropServices
Imports System.Net.Mime.MediaTypeNames
Imports System.Linq

Namespace Support
Public Class AvalaraConnect
    ''' <summary>
    ''' Replaced in the constructor by a DAL bound to the given connection string. All procedure
    ''' calls share this instance and its parameter list, which is why every call starts with
    ''' RemoveParameters.
    ''' </summary>
    Private d As DAL = New DAL()
    Private s As CompanySettings
    ''' <summary>
    ''' Kept so the AvalaraAvaTax client created in calculateTaxesAvalara can open its own
    ''' connection to the same database.
    ''' </summary>
    Private connectionString As String = ""
    Private nonSSOPrefix As String = ""
    Private TMSettings As Config

    Public Sub New(ByVal sConn As String, ByRef oCompanySettings As CompanySettings, ByVal TMSettings As Config)
        d = New DAL(sConn)
        connectionString = sConn
        s = oCompanySettings
        nonSSOPrefix = TMSettings.NonSSOPrefix
        Me.TMSettings = TMSettings
    End Sub


    ''' <summary>
    ''' Returns invoiceKey when the tax call is made, or a negative code naming the failed step:
    ''' -701 no origin address, -702 no client address, -703 expense or labor without a tax code,
    ''' -704 manual line without a tax code, -705 no sales tax record for a returned jurisdiction.
    ''' The -703 and -705 paths delete the invoice before returning; -701, -702 and -704 leave it in
    ''' place.
    ''' </summary>
    Public Function calculateTaxesAvalara(invoiceKey As Integer, Optional createAsApproved As Boolean = False) As Integer
        Dim f As New Functions(d)
        Dim fromAddress = New ASObject()
        Dim toAddress = New ASObject()
        Dim lines As Array
        Dim entity As String
        Dim entityKey As Integer
        Dim invoiceLineKey As Integer
        Dim invoiceLineKeyFld As String
        Dim invoice As ASObject = New ASObject
        Dim CompanyKey As Integer
        Dim AddressKey As Long = 0

        Dim invoiceHeader As ASObject = Common.u.getASObjectFromDataRow(f.GetInvoiceRow(invoiceKey))
        ' Maps InvoiceLineKey to its line row, so tax details from the response can be summed onto
        ' the right line in TotalTaxes.
        Dim invoiceLinesHash As New Hashtable()
        ' InvoiceLineKeys already covered by an expense, labor row or manual line, so the
        ' manual-line pass does not tax a line twice.
        Dim manualLines As New ArrayList

        'Get origin address
        Dim projectRow As ASObject
        Dim GLCompanyKey As Integer = Common.u.OverrideBlank(invoiceHeader("GLCompanyKey"), 0, "")
        CompanyKey = Common.u.OverrideBlank(invoiceHeader("CompanyKey"), 0, "")

        invoice("invoiceHeader") = invoiceHeader
        AddressKey = Common.u.OverrideBlank(invoiceHeader("AddressKey"), 0, "")
        ' The project's GL company is used only when the invoice itself has no GL company and does
        ' have a project.
        If Common.u.OverrideBlank(invoiceHeader("ProjectKey"), 0, "") > 0 And GLCompanyKey = 0 Then
            projectRow = Common.u.getASObjectFromDataRow(f.GetProjectRow(Common.u.OverrideBlank(invoiceHeader("ProjectKey"), 0, "")))
            GLCompanyKey = Common.u.OverrideBlank(projectRow("GLCompanyKey"), 0, "")
        End If
        fromAddress = f.GetCompanyAddress(GLCompanyKey, CompanyKey)
        'get destination address

        If fromAddress Is Nothing OrElse fromAddress.Count = 0 Then
            Return -701
        End If


        toAddress = f.GetClientAddress(invoiceHeader("ClientKey"), AddressKey)
        If toAddress Is Nothing OrElse toAddress.Count = 0 Then
            Return -702
        End If

        ' Assign address variables to the main invoice object
        invoice("fromAddress") = fromAddress
        invoice("toAddress") = toAddress
        ' Get the invoice line details 
        d.RemoveParameters()
        d.AddParameter("@InvoiceKey", invoiceKey)
        d.AddParameter("@AllDetails", 1)
        d.AddParameter("@Platinum", 1)
        ' Result set 1 holds the invoice lines, 2 the labor and 3 the expenses. The code below
        ' depends on this order.
        Dim invoiceDS As DataSet = d.ExecuteDataset("sptInvoiceGetDetail")

        lines = Common.u.getArrayFromDataTable(invoiceDS.Tables(1))
        invoice("invoiceLines") = lines
        Dim labor As Array = Common.u.getArrayFromDataTable(invoiceDS.Tables(2))
        Dim expenses As Array = Common.u.getArrayFromDataTable(invoiceDS.Tables(3))

        ' Duplicate InvoiceLineKeys keep only their first row. TotalTaxes starts at zero so the
        ' response loop can add to it.
        For Each row As ASObject In lines
            If Not invoiceLinesHash.Contains(row("InvoiceLineKey")) Then
                row("TotalTaxes") = 0
                invoiceLinesHash.Add(row("InvoiceLineKey"), row)
            End If
        Next

        For Each exp As ASObject In expenses
            d.RemoveParameters()
            d.AddParameter("@ClientKey", exp("ClientKey"))
            d.AddParameter("@CampaignKey", invoiceHeader("CampaignKey"))
            d.AddParameter("@ProjectKey", exp("ProjectKey"))
            d.AddParameter("@TaskKey", exp("TaskKey"))
            d.AddParameter("@Entity", exp("Type"))
            d.AddParameter("@EntityKey", exp("BilledItem"))
            ' Looks up the tax code through the client/campaign/project/task hierarchy for this
            ' expense's entity. Level and LevelKey report where the code was found.
            Dim levelRow As DataRow = d.ExecuteDataRow("sptAvalaraTaxCodeGetHierarchy")
            ' One expense without a tax code deletes the whole invoice, so the service never
            ' receives a partly coded invoice.
            If levelRow Is Nothing OrElse Common.u.OverrideNull(levelRow("AvalaraTaxCode")) = "" Then
                d.RemoveParameters()
                d.AddParameter("@InvoiceKey", invoiceKey)
                d.ExecNonQuery("sptInvoiceDelete")
                Return -703
            End If
            ' Ref1/Ref2 record the hierarchy level that supplied the code and fall back to the
            ' expense's own Type and BilledItem. They are read back from the response as ref1/ref2
            ' when the tax rows are stored.
            exp("Ref1") = Common.u.OverrideBlank(levelRow("Level"), exp("Type"))
            exp("Ref2") = Common.u.OverrideBlank(levelRow("LevelKey"), exp("BilledItem"))
            exp("AvalaraTaxCode") = levelRow("AvalaraTaxCode")
            exp("Entity") = exp("Type")
            exp("EntityKey") = exp("BilledItem")
            exp("Key") = exp("InvoiceLineKey") & "|" & exp("KeyFld")

            exp("TaxAddress") = New ASObject()
            ' The tax address comes from the project on the matching invoice line, or else from
            ' the expense's own project. If several lines match, the last one wins.
            For Each invLine As ASObject In lines
                If invLine("InvoiceLineKey") = exp("InvoiceLineKey") Then
                    If Common.u.OverrideBlank(invLine("ProjectKey"), 0, "") > 0 Then
                        exp("TaxAddress") = f.GetProjectAddress(invLine("ProjectKey"))
                    Else
                        exp("TaxAddress") = f.GetProjectAddress(exp("ProjectKey"))
                    End If
                End If
            Next
            ' When no project address is found, the expense is taxed at the client's billing
            ' address.
            If exp("TaxAddress").Count = 0 Then exp("TaxAddress") = toAddress

            If Not manualLines.Contains(exp("InvoiceLineKey")) Then
                manualLines.Add(exp("InvoiceLineKey"))
            End If
        Next
        invoice("expenses") = expenses
        ' Labor uses the same tax code lookup as expenses, with Entity fixed to tService and the
        ' billed service as its key. No ClientKey is passed here.
        For Each prod As ASObject In labor
            d.RemoveParameters()
            d.AddParameter("@CampaignKey", invoiceHeader("CampaignKey"))
            d.AddParameter("@ProjectKey", prod("ProjectKey"))
            d.AddParameter("@TaskKey", prod("TaskKey"))
            d.AddParameter("@Entity", "tService")
            d.AddParameter("@EntityKey", prod("BilledService"))
            Dim levelRow As DataRow = d.ExecuteDataRow("sptAvalaraTaxCodeGetHierarchy")
            If levelRow Is Nothing OrElse Common.u.OverrideNull(levelRow("AvalaraTaxCode")) = "" Then
                d.RemoveParameters()
                d.AddParameter("@InvoiceKey", invoiceKey)
                d.ExecNonQuery("sptInvoiceDelete")
                Return -703
            End If
            prod("Ref1") = Common.u.OverrideBlank(levelRow("Level"), "tService")
            prod("Ref2") = Common.u.OverrideBlank(levelRow("LevelKey"), prod("BilledService"))
            prod("AvalaraTaxCode") = levelRow("AvalaraTaxCode")
            prod("Entity") = "tService"
            prod("EntityKey") = prod("BilledService")
            prod("Key") = prod("InvoiceLineKey") & "|" & prod("TimeKey").ToString.ToUpper()
            prod("TaxAddress") = New ASObject()

            For Each invLine As ASObject In lines
                If invLine("InvoiceLineKey") = prod("InvoiceLineKey") Then
                    If Common.u.OverrideBlank(invLine("ProjectKey"), 0, "") > 0 Then
                        prod("TaxAddress") = f.GetProjectAddress(invLine("ProjectKey"))
                    Else
                        prod("TaxAddress") = f.GetProjectAddress(prod("ProjectKey"))
                    End If
                End If
            Next
            If prod("TaxAddress").Count = 0 Then prod("TaxAddress") = toAddress

            If Not manualLines.Contains(prod("InvoiceLineKey")) Then
                manualLines.Add(prod("InvoiceLineKey"))
            End If
        Next
        invoice("labor") = labor

        '   Get manual lines here
        Dim manualLineArray As ArrayList = New ArrayList()

        ' Only lines not already claimed by labor or expenses are considered, and only LineType 2.
        ' A blank LineType counts as 1 and is skipped.
        For Each line As ASObject In lines
            If Not manualLines.Contains(line("InvoiceLineKey")) Then
                If Common.u.OverrideBlank(line("LineType"), 1, "") = 2 Then
                    ' The entity is re-derived when it is blank, or when it is tService/tItem with
                    ' no key. E.g. Entity "tItem" with EntityKey 0 and WorkTypeKey 9 becomes
                    ' tWorkType/9.
                    If (Common.u.OverrideBlank(line("Entity"), "") = "" Or ((Common.u.OverrideBlank(line("Entity")) = "tService" Or Common.u.OverrideBlank(line("Entity")) = "tItem") And Common.u.OverrideBlank(line("EntityKey"), 0, "") = 0)) Then
                        ' use hierarchy to get tax code

                        ' Check and see if the work type is saved against the line
                        If Common.u.OverrideBlank(line("WorkTypeKey"), 0, "") > 0 Then
                            line("Entity") = "tWorkType"
                            line("EntityKey") = line("WorkTypeKey")
                        End If
                        ' With no work type, the entity falls back to the line's project, then the
                        ' invoice's project, then its campaign, and finally "MN" with key 0.
                        If Common.u.OverrideBlank(line("Entity"), "") = "" Then
                            If Common.u.OverrideBlank(line("ProjectKey"), 0, "") > 0 Then
                                line("Entity") = "tProject"
                                line("EntityKey") = line("ProjectKey")
                            ElseIf Common.u.OverrideBlank(invoiceHeader("ProjectKey"), 0, "") > 0 Then
                                line("Entity") = "tProject"
                                line("EntityKey") = invoiceHeader("ProjectKey")
                            ElseIf Common.u.OverrideBlank(invoiceHeader("CampaignKey"), 0, "") > 0 Then
                                line("Entity") = "tCampaign"
                                line("EntityKey") = invoiceHeader("CampaignKey")
                            Else
                                line("Entity") = "MN"
                                line("EntityKey") = 0
                            End If
                        End If
                    End If
                    ' Catches lines whose entity was already set and so skipped the fallback chain
                    ' above.
                    If Common.u.OverrideBlank(line("Entity")) = "" Then
                        line("Entity") = "MN"
                    End If
                    If Common.u.OverrideBlank(line("EntityKey"), 0, "") = 0 Then
                        line("EntityKey") = 0
                    End If
                    '   Get the avalara tax code by hierarchy using the project key first and then going up the hierarchy
                    d.RemoveParameters()
                    d.AddParameter("@ClientKey", line("ClientKey"))
                    d.AddParameter("@CampaignKey", invoiceHeader("CampaignKey"))
                    d.AddParameter("@ProjectKey", line("ProjectKey"))
                    d.AddParameter("@TaskKey", line("TaskKey"))
                    d.AddParameter("@Entity", Common.u.OverrideBlank(line("Entity"), "MN"))
                    d.AddParameter("@EntityKey", line("EntityKey"))
                    Dim levelRow As DataRow = d.ExecuteDataRow("sptAvalaraTaxCodeGetHierarchy")
                    ' Unlike the labor and expense paths, a missing code here returns without
                    ' deleting the invoice.
                    If levelRow Is Nothing OrElse Common.u.OverrideNull(levelRow("AvalaraTaxCode")) = "" Then
                        Return -704
                    End If
                    line("Ref1") = Common.u.OverrideBlank(levelRow("Level"), line("Entity"))
                    line("Ref2") = Common.u.OverrideBlank(levelRow("LevelKey"), line("EntityKey"))
                    line("AvalaraTaxCode") = levelRow("AvalaraTaxCode")
                    line("Key") = line("InvoiceLineKey") & "|" & Common.u.OverrideBlank(line("EntityKey"), Common.u.OverrideBlank(line("InvoiceOrder"), line("DisplayOrder")))
                    line("TaxAddress") = New ASObject()
                    ' Manual lines look only at their own project for a tax address, with no
                    ' invoice-line match as in labor and expenses.
                    If Common.u.OverrideBlank(line("ProjectKey"), 0, "") > 0 Then
                        line("TaxAddress") = f.GetProjectAddress(line("ProjectKey"))
                    End If
                    If line("TaxAddress").Count = 0 Then line("TaxAddress") = toAddress
                    If Not manualLines.Contains(line("InvoiceLineKey")) Then
                        manualLines.Add(line("InvoiceLineKey"))
                    End If
                    manualLineArray.Add(line)
                End If
            End If
        Next
        invoice("manualLines") = manualLineArray.ToArray

        ' Make call to avalara to get the tax information
        Dim av As AvalaraAvaTax = New AvalaraAvaTax(connectionString, s, TMSettings, CompanyKey, invoiceHeader("CreatedByKey"), GLCompanyKey)
        Dim jsonResp As AvaTaxResponse = New AvaTaxResponse(Nothing)

        jsonResp = av.createSalesTaxTransactionDORLEMEX(invoice, False)


        ' Tax data is stored only when the response has no error message and no error flag.
        ' Otherwise nothing below runs and invoiceKey is still returned.
        If Common.u.OverrideBlank(jsonResp.errorMessage) = "" And Not jsonResp.hasError Then
            Dim SalesTaxAmount As Decimal
            ' Clear avalara entries for invoice
            d.RemoveParameters()
            d.AddParameter("@InvoiceKey", invoiceKey)
            ' Previous tax entries are removed first, so recalculating an invoice replaces its tax
            ' rows instead of adding to them.
            d.ExecNonQuery("sptInvoiceTaxAvalaraDelete")
            For Each txfLine As ASObject In jsonResp.resp("lines")
                ' Loop through details and create individual tax entries
                For Each txfDetail As ASObject In txfLine("details")
                    ' The service returns the rate as a fraction, and it is stored as a percent;
                    ' e.g. 0.0625 becomes 6.25.
                    SalesTaxAmount = CDec(txfDetail("rate") * 100)

                    ' Figure out the entity key and invoice line key
                    Dim itemCodeArray As Array = txfLine("itemCode").Split("|")
                    entity = itemCodeArray(0)
                    entityKey = itemCodeArray(1)
                    Dim lineNoArray As Array = txfLine("lineNumber").Split("|")
                    invoiceLineKey = lineNoArray(0)
                    invoiceLineKeyFld = lineNoArray(1)

                    d.RemoveParameters()
                    d.AddParameter("@CompanyKey", CompanyKey)
                    d.AddParameter("@AvalaraTaxCode", txfLine("taxCode"))
                    d.AddParameter("@TaxName", txfDetail("taxName"))
                    d.AddParameter("@TaxRate", SqlDbType.Decimal, 16, SalesTaxAmount, 24, 12)
                    d.AddParameter("@RegionID", SqlDbType.Int, Common.u.OverrideBlank(txfDetail.Item("taxRegionId"), 0, ""))
                    d.AddParameter("@Region", txfDetail.Item("region"))
                    d.AddParameter("@JurisTypeCode", txfDetail.Item("jurisType"))
                    d.AddParameter("@JurisType", txfDetail.Item("jurisdictionType"))
                    d.AddParameter("@JurisCode", txfDetail.Item("jurisCode"))
                    d.AddParameter("@JurisID", SqlDbType.BigInt, Common.u.OverrideBlank(txfDetail.Item("jurisdictionId"), 0, ""))
                    d.AddParameter("@JurisName", txfDetail.Item("jurisName"))

                    d.AddParameter("@RateRuleID", Common.u.OverrideBlank(txfDetail.Item("rateRuleId")))
                    ' Looks up the local sales tax record for this jurisdiction and rate. Its
                    ' SalesTaxKey links the stored tax rows.
                    Dim updateDT As DataRow = d.ExecuteDataRow("sptSalesTaxAvalaraGetUpdate")
                    If Not updateDT Is Nothing Then
                        ' A missing SalesTaxKey deletes the invoice, the same as a missing row, so
                        ' no invoice is left with tax rows that cannot be tied to a sales tax
                        ' record.
                        If Common.u.OverrideNull(updateDT("SalesTaxKey")) = "" Then
                            d.RemoveParameters()
                            d.AddParameter("@InvoiceKey", invoiceKey)
                            d.ExecNonQuery("sptInvoiceDelete")
                            Return -705
                        End If
                    Else
                        d.RemoveParameters()
                        d.AddParameter("@InvoiceKey", invoiceKey)
                        d.ExecNonQuery("sptInvoiceDelete")
                        Return -705
                    End If

                    Dim salesTaxKey As Integer = updateDT("SalesTaxKey")

                    d.RemoveParameters()
                    d.AddParameter("@InvoiceKey", invoiceKey)
                    d.AddParameter("@InvoiceLineKey", invoiceLineKey)
                    d.AddParameter("@KeyFld", invoiceLineKeyFld)
                    d.AddParameter("@Entity", entity)
                    d.AddParameter("@EntityKey", entityKey)
                    ' The code level falls back to the itemCode's entity and key when ref1/ref2
                    ' are blank in the response.
                    d.AddParameter("@CodeLevelEntity", Common.u.OverrideBlank(txfLine("ref1"), entity))
                    d.AddParameter("@CodeLevelEntityKey", Common.u.OverrideBlank(txfLine("ref2"), entityKey, ""))
                    d.AddParameter("@AvalaraTaxCode", txfLine("taxCode"))
                    d.AddParameter("@TaxName", txfDetail("taxName"))
                    d.AddParameter("@TaxableAmount", SqlDbType.Money, 16, txfDetail("taxableAmount"))
                    d.AddParameter("@TaxRate", SqlDbType.Decimal, 16, SalesTaxAmount, 24, 12)
                    d.AddParameter("@SalesTaxAmount", SqlDbType.Money, 16, txfDetail("tax"))
                    d.AddParameter("@AvalaraTransactionID", jsonResp.resp("id"))
                    d.AddParameter("@RegionID", SqlDbType.Int, (txfDetail.Item("taxRegionId")))
                    d.AddParameter("@Region", txfDetail.Item("region"))
                    d.AddParameter("@JurisTypeCode", txfDetail.Item("jurisType"))
                    d.AddParameter("@JurisType", txfDetail.Item("jurisdictionType"))
                    d.AddParameter("@JurisCode", txfDetail.Item("jurisCode"))
                    d.AddParameter("@JurisID", SqlDbType.BigInt, txfDetail.Item("jurisdictionId"))
                    d.AddParameter("@JurisName", txfDetail.Item("jurisName"))
                    d.AddParameter("@SalesTaxKey", salesTaxKey)
                    d.AddParameter("@TotalAmount", SqlDbType.Money, 16, txfLine.Item("lineAmount"))
                    ' The new tax row's identity is read back right after the insert, so the line
                    ' tax record below can point to it.
                    d.AddIdentity("@oIdentity")
                    d.ExecNonQuery("sptInvoiceTaxAvalaraInsert")
                    Dim invoiceTaxKey As Integer = d.GetIdentity("@oIdentity")
                    Dim itemTx As ASObject = invoiceLinesHash.Item(invoiceLineKey)
                    ' Adds each jurisdiction's tax onto the line; e.g. state 3.00 plus county 0.50
                    ' gives TotalTaxes 3.50 for that line.
                    itemTx("TotalTaxes") += txfDetail.Item("tax")

                    d.RemoveParameters()
                    d.AddParameter("@InvoiceLineKey", invoiceLineKey)
                    d.AddParameter("@SalesTaxKey", salesTaxKey)
                    d.AddParameter("@SalesTaxAmount", SqlDbType.Money, 16, txfDetail.Item("tax"))
                    d.AddParameter("@InvoiceTaxAvalaraKey", invoiceTaxKey)
                    d.AddIdentity("@oIdentity")
                    d.ExecNonQuery("sptInvoiceLineTaxInsert")
                Next
            Next

            ' Runs over every line in the hash, so lines with no returned tax are written with
            ' their starting zero.
            For Each txfItem As DictionaryEntry In invoiceLinesHash
                Dim itemTaxRes As ASObject = txfItem.Value
                Dim lineKey As Integer = txfItem.Key

                ' update the invoice line
                d.RemoveParameters()
                d.AddParameter("@InvoiceLineKey", lineKey)
                d.AddParameter("@SalesTaxAmount", SqlDbType.Money, 16, itemTaxRes.Item("TotalTaxes"))
                d.ExecNonQuery("sptInvoiceLineUpdateTaxAvalara")
            Next
            ' update the invoice row
            d.RemoveParameters()
            d.AddParameter("@InvoiceKey", invoiceKey)
            ' The invoice total uses the service's totalTax rather than the sum of the line
            ' totals.
            d.AddParameter("@SalesTaxAmount", SqlDbType.Money, 16, jsonResp.resp("totalTax"))
            d.ExecNonQuery("sptInvoiceUpdateTaxAvalara")
            ' A child of a split bill gets the split-bill tax update and then its summary rebuilt;
            ' any other invoice has its amounts recalculated directly.
            If Common.u.OverrideBlank(invoiceHeader("ParentInvoiceKey"), 0, "") > 0 Then
                ' update the split bill invoice to the right tax amt
                d.RemoveParameters()
                d.AddParameter("@InvoiceKey", invoiceKey)
                d.ExecNonQuery("sptInvoiceTaxUpdateAvalaraSplitBill")
                ' recalculate invoice totals for child invoice
                d.RemoveParameters()
                d.AddParameter("@InvoiceKey", invoiceKey)
                d.ExecNonQuery("sptInvoiceSummary")
            Else
                d.RemoveParameters()
                d.AddParameter("@InvoiceKey", invoiceKey)
                d.ExecNonQuery("sptInvoiceRecalcAmounts")
            End If
        End If
        ' Reached both after a stored result and after an error response. In the error case no tax
        ' rows were changed.
        Return invoiceKey
    End Function

End Class
End Namespace
