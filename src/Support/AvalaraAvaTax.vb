' Wraps the AvaTax REST v2 service for one company: a constructor picks the sandbox or production
' host and loads credentials, then each public method builds a URL, query string or JSON body and
' returns the reply wrapped in an AvaTaxResponse. Most calls go through sendAvalaraRequest, which
' attaches a Basic authorization header and a client header, sends the request, writes a row
' through insertAvalaraLog and turns exceptions into error responses; resolveAddress and
' getAccountConfiguration send and log on their own. The transaction methods that begin with
' overrideCompany may replace the instance's company code with a GL company's ID, and that change
' holds for every later call on the same object. Documents are created with the invoice number as
' their code, and commit, uncommit, lookup, rename and void reach them by that code in the URL.
Imports Newtonsoft.Json
Imports com.TheSilentGroup.Fluorine
Imports System.Web.HttpUtility
Imports System.Text
Namespace Support
    ''' <summary>
    ''' Each instance holds one host, one credential pair and one company code. The code can be
    ''' replaced once overrideCompany validates the GL company given to the constructor, and every
    ''' later request on the instance then uses the replaced code.
    ''' </summary>
    Public Class AvalaraAvaTax

        '============================================================
        ' UTILITIES 
        ' Foundation object variables and constructor
        '============================================================

        Private u As New Utilities
        ''' <summary>
        ''' Replaced in the second constructor by a Functions bound to that constructor's DAL, which
        ''' then serves both the company row and the GL company row lookups.
        ''' </summary>
        Private f As New Functions
        ''' <summary>
        ''' Parses every reply body into ASObject graphs, and serializes request bodies and the
        ''' payloads written to the log.
        ''' </summary>
        Private jsonSer As New Framework.Converters.WJsonSerializer
        ''' <summary>
        ''' Sent as the content type of every request, GET or POST, and stored with each log row.
        ''' </summary>
        Private contentType As String = "application/json"
        ''' <summary>
        ''' Written only by the second constructor and stamped on each log row; under the default
        ''' constructor both stay 0.
        ''' </summary>
        Private companyKey, userKey As Int32
        ''' <summary>
        ''' The field initializer builds a default DAL, which the second constructor replaces with
        ''' one on the passed connection string; insertAvalaraLog writes through whichever DAL is
        ''' current.
        ''' </summary>
        Dim d As New DAL
        Dim s As CompanySettings
        Dim connectionString As String = ""
        Dim nonSSOPrefix As String = ""
        Dim TMSettings As Config
        Dim timeFormat As String = "yyyy'-'MM'-'dd'T'HH':'mm':'ssZ"

        ''' <summary>
        ''' The active host, credentials and company code. Every URL and the authorization header
        ''' are built from these, so a constructor must have set them before any request is made.
        ''' </summary>
        Private AVATAX_BASE_URL As String
        Private AVATAX_ACCOUNT_ID As String
        Private AVATAX_LICENSE_KEY As String
        Private AVATAX_COMPANY_CODE As String
        ''' <summary>
        ''' Gates insertAvalaraLog. A Boolean field starts as False, so under the default
        ''' constructor no log rows are written at all.
        ''' </summary>
        Private AVATAX_LOGGING_ENABLED As Boolean
        ''' <summary>
        ''' When True, createSalesTaxTransactionDORLEMEX, addTransactionLines,
        ''' deleteTransactionLines and adjustTransactionDORLEMEX all send the SalesOrder document
        ''' type instead of SalesInvoice, keeping one invoice's calls on one type.
        ''' </summary>
        Private AVATAX_DOC_RECORDING_DISABLED As Boolean
        ''' <summary>
        ''' A value above 0 makes overrideCompany look up that GL company and try its ID as the
        ''' company code; 0, the constructor default, leaves the loaded code alone.
        ''' </summary>
        Private AVATAX_GL_COMPANY_KEY As Long

        ''' <summary>
        ''' Host roots only; each method appends its own path beginning with /api/v2.
        ''' </summary>
        Private AVATAX_BASE_URL_PRODUCTION As String = "https://rest.avatax.com"
        ''' <summary>
        ''' These fixed credentials are used only by the default constructor; the second constructor
        ''' reads account, key and company code from the company row instead.
        ''' </summary>
        Private Const AVATAX_ACCOUNT_ID_PRODUCTION As String = "<AVATAX_PRODUCTION_ACCOUNT_ID>"
        Private Const AVATAX_LICENSE_KEY_PRODUCTION As String = "<AVATAX_PRODUCTION_LICENSE_KEY>"
        Private Const AVATAX_COMPANY_CODE_PRODUCTION As String = "MIVINO"

        ''' <summary>
        ''' Chosen by the second constructor when the company row flags sandbox, or by the default
        ''' constructor when AvalaraSite is Sandbox.
        ''' </summary>
        Private AVATAX_BASE_URL_SANDBOX As String = "https://sandbox-rest.avatax.com"
        Private Const AVATAX_ACCOUNT_ID_SANDBOX As String = "<AVATAX_SANDBOX_ACCOUNT_ID>"
        Private Const AVATAX_LICENSE_KEY_SANDBOX As String = "<AVATAX_SANDBOX_LICENSE_KEY>"
        Private Const AVATAX_COMPANY_CODE_SANDBOX As String = "MIVINO"

        ' Default constructor for creating the avatax class from outside admin/service projects
        Public Sub New()
            ' Both settings must match: AdminSite "1" together with AvalaraSite exactly
            ' "Production" or "Sandbox". Any other combination sets no host, credentials or
            ' company code, so those fields stay Nothing. And does not short-circuit, so both
            ' settings are read in each test.
            If u.GetAppSetting("AdminSite") = "1" And u.GetAppSetting("AvalaraSite") = "Production" Then
                AVATAX_BASE_URL = AVATAX_BASE_URL_PRODUCTION
                AVATAX_ACCOUNT_ID = AVATAX_ACCOUNT_ID_PRODUCTION
                AVATAX_LICENSE_KEY = AVATAX_LICENSE_KEY_PRODUCTION
                AVATAX_COMPANY_CODE = AVATAX_COMPANY_CODE_PRODUCTION
            ElseIf u.GetAppSetting("AdminSite") = "1" And u.GetAppSetting("AvalaraSite") = "Sandbox" Then
                AVATAX_BASE_URL = AVATAX_BASE_URL_SANDBOX
                AVATAX_ACCOUNT_ID = AVATAX_ACCOUNT_ID_SANDBOX
                AVATAX_LICENSE_KEY = AVATAX_LICENSE_KEY_SANDBOX
                AVATAX_COMPANY_CODE = AVATAX_COMPANY_CODE_SANDBOX
            End If
        End Sub

        ''' <summary>
        ''' Loads everything from the company row of passedCompanyKey, so that row must exist and
        ''' carry the Avalara columns. The DAL and Functions are rebuilt on sConn first because the
        ''' row lookup goes through f. A non-zero glCompanyKey switches on the company code
        ''' replacement in overrideCompany.
        ''' </summary>
        Public Sub New(sConn As String, ByRef oCompanySettings As CompanySettings, TMSettings As Config, passedCompanyKey As Long, passedUserKey As Long, Optional glCompanyKey As Long = 0L)
            d = New DAL(sConn)
            connectionString = sConn
            s = oCompanySettings
            ' The parameter shadows the field of the same name, so this line reads the argument
            ' and the next one stores it through Me.
            nonSSOPrefix = TMSettings.NonSSOPrefix
            Me.TMSettings = TMSettings
            ' Must follow the new DAL so that the company lookup below runs against sConn rather
            ' than the default connection.
            f = New Functions(d)
            companyKey = passedCompanyKey
            userKey = passedUserKey

            ' A column absent from the row makes the DataRow indexer throw ArgumentException,
            ' which leaves the constructor without an instance.
            Dim coRow As DataRow = f.GetCompanyRow(companyKey)
            'Make sure that the Avalara columns are added to Companies table
            If u.OverrideBlank(coRow("AvalaraSandboxEnabled"), 0) = 1 Then
                ' Only a value of exactly 1 selects the sandbox; a blank, NULL or any other number
                ' falls through to production.
                AVATAX_BASE_URL = AVATAX_BASE_URL_SANDBOX
            Else
                AVATAX_BASE_URL = AVATAX_BASE_URL_PRODUCTION
            End If
            ' Blank columns become empty strings here, and those go into the authorization header
            ' and the company code as they are.
            AVATAX_ACCOUNT_ID = u.OverrideBlank(coRow("AvalaraAccountID"), "")
            AVATAX_LICENSE_KEY = u.OverrideBlank(coRow("AvalaraLicenseKey"), "")
            AVATAX_COMPANY_CODE = u.OverrideBlank(coRow("AvalaraCompanyCode"), "")
            ' When these columns are blank, logging defaults to on and doc recording to enabled,
            ' so SalesInvoice is used.
            AVATAX_LOGGING_ENABLED = u.OverrideBlank(coRow("AvalaraLoggingEnabled"), True, "")
            AVATAX_DOC_RECORDING_DISABLED = u.OverrideBlank(coRow("AvalaraDocRecordingDisabled"), False, "")
            AVATAX_GL_COMPANY_KEY = glCompanyKey
        End Sub

        Public ReadOnly Property accountID As String
            Get
                Return AVATAX_ACCOUNT_ID
            End Get
        End Property

        ''' <summary>
        ''' Returns the current code, which overrideCompany may have replaced with a GL company ID
        ''' since construction.
        ''' </summary>
        Public ReadOnly Property companyCode As String
            Get
                Return AVATAX_COMPANY_CODE
            End Get
        End Property

        ' Private helper to keep a single connection string param passed that is stored in the class instantiation above.
        Private Function getDAL(Optional ByVal connectionString As String = "") As DAL
            ' The parameter shadows the connectionString field, so only an argument actually
            ' passed in is used; with none, or an empty one, the DAL comes from its parameterless
            ' constructor.
            If connectionString.Length > 0 Then
                Return New DAL(connectionString)
            Else
                Return New DAL
            End If
        End Function

        '============================================================
        ' FUNCTION sendAvalaraRequest
        ' Descr:   Private function to send and log any Avalara request
        ' Params: request url, request post data, a serialized object of the request data, type of request (GET/POST), Are the headers encoded
        ' Return:  AvaTaxReponse object. Puts the anonymous object into a typed class for better readability
        '============================================================
        Private Function sendAvalaraRequest(url As String, Optional postData As String = "", Optional req As ASObject = Nothing, Optional methodType As Framework.HTTPService.HTTPMethod = Framework.HTTPService.HTTPMethod.HTTP_GET, Optional encodedContentLength As Boolean = False) As AvaTaxResponse
            Dim newDAL As DAL
            Dim o As AvaTaxResponse
            Dim resp As ASObject
            ' Only filled in the last fallback, when the first exception's message cannot be
            ' turned into a response.
            Dim err As ASObject = New ASObject
            Dim requestTime As New Date
            Dim responseTime As New Date

            ' Any exception in this block, including one thrown by the log insert after a good
            ' response, sends a GET a second time. A POST such as create, commit or void is not
            ' resent; it goes straight to the error handling below.
            Try
                ' Timestamps are UTC and bracket the HTTP exchange plus the JSON parse, not the
                ' log insert that follows.
                requestTime = DateTime.UtcNow
                If methodType = Framework.HTTPService.HTTPMethod.HTTP_GET Then
                    ' For GET, postData is a ready query string such as "?$top=1&..." appended to
                    ' the URL, and no body is sent; req is ignored.
                    resp = jsonSer.DeserializeObject(Framework.HTTPService.Send(url & postData, "", methodType, contentType, getAuthHeader() & "^" & getClientHeader(), True, "", "", encodedContentLength, True, True, False))
                Else
                    ' For POST, req is serialized as the body with dates written to the second and
                    ' without a zone suffix; postData is not sent and url is used as given.
                    resp = jsonSer.DeserializeObject(Framework.HTTPService.Send(url, jsonSer.SerializeASObject(req, "yyyy'-'MM'-'dd'T'HH':'mm':'ss"), methodType, contentType, getAuthHeader() & "^" & getClientHeader(), True, "", "", encodedContentLength, True, True, False))
                End If
                responseTime = DateTime.UtcNow
                ' The logged payload is postData when it is non-empty, otherwise the serialized
                ' request; the reply's errorMessage and id fill the error and transaction ID
                ' columns.
                insertAvalaraLog(companyKey, userKey, "", 0, url, methodType.ToString, contentType, getAuthHeader() & "^" & getClientHeader(), IIf(postData = "", jsonSer.SerializeASObject(req, "yyyy'-'MM'-'dd'T'HH':'mm':'ss"), postData), jsonSer.SerializeASObject(resp, "yyyy'-'MM'-'dd'T'HH':'mm':'ss"), u.OverrideBlank(resp("errorMessage")), requestTime, responseTime, resp("id"))
                ' A reply that Send returns without throwing is wrapped here whatever its
                ' contents, including an error body; only exceptions take the paths below.
                o = New AvaTaxResponse(resp)
            Catch exFirst As Exception 'Look for avatax error      
                ' For a GET the second attempt repeats the first exactly. requestTime is reset so the logged
                ' times cover only this attempt. A POST is not resent.
                Try
                    ' Rethrowing the same object means that, for a POST, exRetry below is exFirst
                    ' itself, so both handlers see one error.
                    If methodType <> Framework.HTTPService.HTTPMethod.HTTP_GET Then Throw exFirst
                    requestTime = DateTime.UtcNow
                    If methodType = Framework.HTTPService.HTTPMethod.HTTP_GET Then
                        resp = jsonSer.DeserializeObject(Framework.HTTPService.Send(url & postData, "", methodType, contentType, getAuthHeader() & "^" & getClientHeader(), True, "", "", encodedContentLength, True, True, False))
                    Else
                        resp = jsonSer.DeserializeObject(Framework.HTTPService.Send(url, jsonSer.SerializeASObject(req, "yyyy'-'MM'-'dd'T'HH':'mm':'ss"), methodType, contentType, getAuthHeader() & "^" & getClientHeader(), True, "", "", encodedContentLength, True, True, False))
                    End If
                    responseTime = DateTime.UtcNow
                    insertAvalaraLog(companyKey, userKey, "", 0, url, methodType.ToString, contentType.ToString, getAuthHeader() & "^" & getClientHeader(), IIf(postData = "", jsonSer.SerializeASObject(req, "yyyy'-'MM'-'dd'T'HH':'mm':'ss"), postData), jsonSer.SerializeASObject(resp, "yyyy'-'MM'-'dd'T'HH':'mm':'ss"), u.OverrideBlank(resp("errorMessage")), requestTime, responseTime, resp("id"))
                    o = New AvaTaxResponse(resp)
                Catch exRetry As Exception
                    ' The request failed (both attempts, for a GET). The first exception's message is parsed as a JSON
                    ' body. If it does not parse, a generic error carrying the retry's message is
                    ' returned instead.
                    Try
                        ' requestTime still holds the start of the last attempt made, which for a
                        ' POST is the only attempt.
                        responseTime = DateTime.UtcNow
                        ' The empty response column and the first exception's message mark this
                        ' row as a failed call.
                        insertAvalaraLog(companyKey, userKey, "", 0, url, methodType.ToString, contentType.ToString, getAuthHeader() & "^" & getClientHeader(), IIf(postData = "", jsonSer.SerializeASObject(req, "yyyy'-'MM'-'dd'T'HH':'mm':'ss"), postData), "", u.OverrideBlank(exFirst.Message), requestTime, responseTime)
                        o = New AvaTaxResponse(jsonSer.DeserializeObject(exFirst.Message))
                    Catch exLog As Exception
                        err.Add("error", "UNKNOWN_AVATAX_ERROR(ex3)")
                        err.Add("error_message", exRetry.Message)
                        ' If this insert also throws, the exception leaves sendAvalaraRequest and
                        ' reaches the calling method's own catch, which returns its labelled
                        ' UNKNOWN_AVATAX_ERROR response instead.
                        insertAvalaraLog(companyKey, userKey, "", 0, url, methodType.ToString, contentType.ToString, getAuthHeader() & "^" & getClientHeader(), IIf(postData = "", jsonSer.SerializeASObject(req, "yyyy'-'MM'-'dd'T'HH':'mm':'ss"), postData), "", u.OverrideBlank(exRetry.Message), requestTime, responseTime)
                        o = New AvaTaxResponse(err)
                    End Try
                End Try
            End Try
            Return o
        End Function

        ''' <summary>
        ''' Runs before the transaction calls so their URLs and bodies use the GL company's code
        ''' when AvaTax knows it. With a GL key whose GLCompanyID is "abc", validateCompany filters
        ''' on 'ABC'; a count above 0 stores "abc" as read, while a count of 0 keeps the existing
        ''' code and reports no error. Callers return this response unchanged when hasError is set.
        ''' </summary>
        Private Function overrideCompany() As AvaTaxResponse
            ' With no GL company key this empty response is what callers test, and the company
            ' code stays as loaded.
            Dim avaResp = New AvaTaxResponse(Nothing)
            If (AVATAX_GL_COMPANY_KEY > 0) Then
                ' The GL company row is read and the company query sent on every call, so each
                ' guarded method costs one lookup and one extra GET.
                Dim glCoRow As DataRow = f.GetGLCompanyRow(AVATAX_GL_COMPANY_KEY)
                Dim asoGLCo As ASObject = u.getASObjectFromDataRow(glCoRow)
                Dim glCo As String = asoGLCo("GLCompanyID")
                avaResp = validateCompany(glCo)
                ' Both tests are evaluated because And does not short-circuit; a reply without a
                ' count is treated as 0 and leaves the code unchanged.
                If Not avaResp.hasError And u.OverrideBlank(avaResp.resp("@recordsetCount"), 0) > 0 Then
                    AVATAX_COMPANY_CODE = glCo
                End If
            End If
            Return avaResp
        End Function

        '============================================================
        ' FUNCTION ping
        ' Descr:   Api ping to check credentials. Should get a resp of 'Authenticated'
        ' Return:  AvaTaxReponse object. Puts the anonymous object into a typed class for better readability
        ' API Doc: https://developer.avalara.com/api-reference/avatax/rest/v2/methods/Utilites/PingGet/
        '============================================================
        Public Function ping() As AvaTaxResponse
            ' Sends one GET through sendAvalaraRequest; the catch here, like those of the wrappers
            ' below, handles only an exception that escapes that method's own fallbacks.
            Dim url As String = AVATAX_BASE_URL & "/api/v2/utilities/ping"
            Dim resp As AvaTaxResponse = New AvaTaxResponse(Nothing)
            Dim err As ASObject = New ASObject
            Dim postData As String = ""

            Try
                resp = sendAvalaraRequest(url, postData, Nothing, Framework.HTTPService.HTTPMethod.HTTP_GET)
                Return resp
            Catch ex As Exception
                err.Add("error", "UNKNOWN_AVATAX_ERROR(ping)")
                err.Add("error_message", ex.Message)
                Return New AvaTaxResponse(err)
            End Try
        End Function

        '============================================================
        ' FUNCTION getAccount
        ' Descr:   Get account information from Avalara. Should confirm number of companies you have on your account and check # of transactions to finance.
        ' Return:  AvaTaxReponse object. Puts the anonymous object into a typed class for better readability
        ' API Doc: https://developer.avalara.com/api-reference/avatax/rest/v2/methods/Accounts/GetAccount/
        '============================================================
        Public Function getAccount() As AvaTaxResponse
            ' The account ID goes into the path as loaded, without URL encoding.
            Dim url As String = AVATAX_BASE_URL & "/api/v2/accounts/" & AVATAX_ACCOUNT_ID.ToString()
            Dim resp As AvaTaxResponse = New AvaTaxResponse(Nothing)
            Dim err As ASObject = New ASObject
            Dim postData As String = ""

            Try
                resp = sendAvalaraRequest(url, postData, Nothing, Framework.HTTPService.HTTPMethod.HTTP_GET)
                Return resp
            Catch ex As Exception
                err.Add("error", "UNKNOWN_AVATAX_ERROR(getAccount)")
                err.Add("error_message", ex.Message)
                Return New AvaTaxResponse(err)
            End Try
        End Function

        '============================================================
        ' FUNCTION getAccountConfiguration
        ' Descr:   Get account configuration information from Avalara.
        ' Return:  AvaTaxReponse object. Puts the anonymous object into a typed class for better readability
        ' API Doc: https://developer.avalara.com/api-reference/avatax/rest/v2/methods/Accounts/GetAccountConfiguration/
        '============================================================
        Public Function getAccountConfiguration() As AvaTaxResponse
            ' Sends and logs on its own rather than through sendAvalaraRequest, so it makes a
            ' single attempt and writes no log row when the call throws.
            Dim url As String = AVATAX_BASE_URL & "/api/v2/accounts/" & AVATAX_ACCOUNT_ID.ToString() & "/configuration"

            Dim o As ASObject = New ASObject
            Dim err As ASObject = New ASObject
            Dim requestTime As New Date
            Dim responseTime As New Date
            Try
                requestTime = DateTime.UtcNow
                o = jsonSer.DeserializeObject(Framework.HTTPService.Send(url, "", Framework.HTTPService.HTTPMethod.HTTP_GET, contentType, getAuthHeader() & "^" & getClientHeader(), True, "", "", False, True, True, False))

                responseTime = DateTime.UtcNow
                ' A throw from this insert is handled like a failed request: its message is tried
                ' as JSON below.
                insertAvalaraLog(companyKey, userKey, "", 0, url, Framework.HTTPService.HTTPMethod.HTTP_GET.ToString, contentType, getAuthHeader() & "^" & getClientHeader(), "", jsonSer.SerializeASObject(o, "yyyy'-'MM'-'dd'T'HH':'mm':'ss"), u.OverrideBlank(o("errorMessage")), requestTime, responseTime, o("id"))
            Catch ex As Exception
                Try
                    'Service object sometimes throws exception returning error when it is set on
                    Return New AvaTaxResponse(jsonSer.DeserializeObject(ex.Message))
                Catch ex2 As Exception
                    ' Reached when the exception text is not JSON; the message returned is the
                    ' parse error's, not the original failure's.
                    err.Add("error", "UNKNOWN_AVATAX_ERROR(getAccountConfiguration)")
                    err.Add("error_message", ex2.Message)
                    Return New AvaTaxResponse(err)
                End Try
            End Try

            ' Cast the configuration data into typed ASObjects to be sent as json to the client
            Dim serviceConfig As New ASObject
            Dim taxServiceConfig As New ASObject
            ' A reply with no array, such as an error body, is passed back unchanged.
            If o("array") Is Nothing Then
                Return New AvaTaxResponse(o)
            End If
            ' Each entry has a name and a value; only the two names below are kept, each as a
            ' string under its own name. Entries AddressServiceConfig = "x" and Other = "y" give
            ' addressServiceConfig {AddressServiceConfig: "x"} and an empty taxServiceConfig.
            For i As Integer = 0 To o("array").length - 1 Step 1
                Select Case o("array")(i)("name").ToString
                    Case "AddressServiceConfig"
                        serviceConfig.Add(o("array")(i)("name").ToString, o("array")(i)("value").ToString)
                    Case "TaxServiceConfig"
                        taxServiceConfig.Add(o("array")(i)("name").ToString, o("array")(i)("value").ToString)
                End Select
            Next

            ' Both keys are present in the result whenever the array exists, empty when no entry
            ' matched.
            Dim svcObjs As New ASObject
            svcObjs("addressServiceConfig") = serviceConfig
            svcObjs("taxServiceConfig") = taxServiceConfig

            Return New AvaTaxResponse(svcObjs)
        End Function

        '============================================================
        ' FUNCTION getCountryCodes
        ' Descr:   Get a list of country codes and their related data
        ' Return:  AvaTaxReponse object. Puts the anonymous object into a typed class for better readability
        ' API Doc:  https://developer.avalara.com/api-reference/avatax/rest/v2/methods/Definitions/ListCountries/
        '============================================================
        Public Function getCountryCodes() As AvaTaxResponse
            ' Lists a definition table that is not company specific, so neither the company code
            ' nor overrideCompany plays any part.
            Dim url As String = AVATAX_BASE_URL & "/api/v2/definitions/countries"
            Dim resp As AvaTaxResponse = New AvaTaxResponse(Nothing)
            Dim err As ASObject = New ASObject
            Dim postData As String = ""

            Try
                resp = sendAvalaraRequest(url, postData, Nothing, Framework.HTTPService.HTTPMethod.HTTP_GET)
                Return resp
            Catch ex As Exception
                err.Add("error", "UNKNOWN_AVATAX_ERROR(getCountryCodes)")
                err.Add("error_message", ex.Message)
                Return New AvaTaxResponse(err)
            End Try
        End Function

        '============================================================
        ' FUNCTION getRegionCodes
        ' Descr:   Get a list of region codes with limited data, to be used for provinces, states, etc.
        ' Return:  AvaTaxReponse object. Puts the anonymous object into a typed class for better readability
        ' API Doc:  https://developer.avalara.com/api-reference/avatax/rest/v2/methods/Definitions/ListRegions/
        '============================================================
        Public Function getRegionCodes() As AvaTaxResponse
            ' Same single GET pattern as getCountryCodes, against the regions definition list.
            Dim url As String = AVATAX_BASE_URL & "/api/v2/definitions/regions"
            Dim resp As AvaTaxResponse = New AvaTaxResponse(Nothing)
            Dim err As ASObject = New ASObject
            Dim postData As String = ""

            Try
                resp = sendAvalaraRequest(url, postData, Nothing, Framework.HTTPService.HTTPMethod.HTTP_GET)
                Return resp
            Catch ex As Exception
                err.Add("error", "UNKNOWN_AVATAX_ERROR(getRegionCodes)")
                err.Add("error_message", ex.Message)
                Return New AvaTaxResponse(err)
            End Try
        End Function

        '============================================================
        ' FUNCTION resolveAddress
        ' Descr:   Resolve and validate the given address with Avalara
        ' Params: address object (address1-3, city, state, postalCode, country)
        ' Return:  AvaTaxReponse object. Puts the anonymous object into a typed class for better readability
        '============================================================
        Public Function resolveAddress(address As ASObject) As AvaTaxResponse
            ' Builds its own query string and sends one GET outside sendAvalaraRequest, so there
            ' is no second attempt and a failed call writes no log row.
            Dim url As String = AVATAX_BASE_URL & "/api/v2/addresses/resolve"
            Dim resp As ASObject = New ASObject
            Dim err As ASObject = New ASObject
            Dim postData As String
            Dim requestTime As New Date
            Dim responseTime As New Date

            Try
                'Build query string parameters from the address object that is passed in
                postData = "?line1=" & System.Web.HttpUtility.UrlEncode("" & address("address1"))
                ' Concatenating with "" turns a missing field into an empty value, and UrlEncode
                ' writes spaces as plus signs, so address1 "1 Main St" becomes line1=1+Main+St.
                ' Every key is sent even when empty, and state is sent as region.
                postData = postData & "&line2=" & System.Web.HttpUtility.UrlEncode("" & address("address2"))
                postData = postData & "&line3=" & System.Web.HttpUtility.UrlEncode("" & address("address3"))
                postData = postData & "&city=" & System.Web.HttpUtility.UrlEncode("" & address("city"))
                postData = postData & "&region=" & System.Web.HttpUtility.UrlEncode("" & address("state"))
                postData = postData & "&postalcode=" & System.Web.HttpUtility.UrlEncode("" & address("postalCode"))
                postData = postData & "&country=" & System.Web.HttpUtility.UrlEncode("" & address("country"))
                postData &= "&textCase=Mixed"
                requestTime = DateTime.UtcNow
                resp = jsonSer.DeserializeObject(Framework.HTTPService.Send(url & postData, "", Framework.HTTPService.HTTPMethod.HTTP_GET, contentType, getAuthHeader() & "^" & getClientHeader(), True, "", "", False, True, True, False))
                responseTime = DateTime.UtcNow


                ' The first validated address decides the outcome. On UnknownAddressType the first
                ' message's summary and details are joined with " - " under error, for example
                ' "Not found - No match". A reply lacking validatedAddresses or messages throws
                ' and ends in the generic error below.
                If resp("validatedAddresses")(0)("addressType") = "UnknownAddressType" Then
                    resp.Add("error", resp("messages")(0)("summary") & " - " & resp("messages")(0)("details"))
                End If
                ' Logged after the error key is added, so the stored reply includes it; the logged
                ' post data is the query string.
                insertAvalaraLog(companyKey, userKey, "", 0, url, Framework.HTTPService.HTTPMethod.HTTP_GET.ToString, contentType, getAuthHeader() & "^" & getClientHeader(), postData, jsonSer.SerializeASObject(resp, "yyyy'-'MM'-'dd'T'HH':'mm':'ss"), u.OverrideBlank(resp("errorMessage")), requestTime, responseTime, resp("id"))
                Return New AvaTaxResponse(resp)
            Catch ex As Exception 'Look for avatax error      
                err.Add("error", "UNKNOWN_AVATAX_ERROR(resolveAddress)")
                err.Add("error_message", ex.Message)
                Return New AvaTaxResponse(err)
            End Try
        End Function

        '============================================================
        ' FUNCTION getTaxCode
        ' Descr:   Get the tax codes of the company from Avalara
        ' Params: taxCode object
        ' Return:  AvaTaxReponse object. Puts the anonymous object into a typed class for better readability
        ' API Doc: https://developer.avalara.com/api-reference/avatax/rest/v2/methods/Companies/GetTaxCode/
        '============================================================
        Public Function getTaxCode(taxCode As ASObject) As AvaTaxResponse
            ' Lists tax codes under the current company code, which may be the loaded one or one
            ' set earlier by overrideCompany; the request carries no filter.
            Dim url As String = AVATAX_BASE_URL & "/api/v2/companies/" & AVATAX_COMPANY_CODE & "/taxcodes/"
            Dim resp As AvaTaxResponse = New AvaTaxResponse(Nothing)
            Dim err As ASObject = New ASObject
            Dim postData As String = ""

            Try
                resp = sendAvalaraRequest(url, postData, Nothing, Framework.HTTPService.HTTPMethod.HTTP_GET)
                Return resp
            Catch ex As Exception
                err.Add("error", "UNKNOWN_AVATAX_ERROR(getTaxCode)")
                err.Add("error_message", ex.Message)
                Return New AvaTaxResponse(err)
            End Try
        End Function

        '============================================================
        ' FUNCTION validateTaxCode
        ' Descr:   Get the details for the given taxCode from the taxcodes definition table. This is not company specific 
        '       and instead should be used to determine if a code is valid in Avalara for creating transactions
        ' Params: the taxcode string to check
        ' Return:  AvaTaxReponse object. Puts the anonymous object into a typed class for better readability
        ' API Doc: https://developer.avalara.com/api-reference/avatax/rest/v2/methods/Definitions/ListTaxCodes/
        '============================================================
        Public Function validateTaxCode(taxCode As String) As AvaTaxResponse
            ' Checks the global definitions list, so the answer does not depend on the company
            ' code.
            Dim url As String = AVATAX_BASE_URL & "/api/v2/definitions/taxcodes"
            Dim resp As AvaTaxResponse = New AvaTaxResponse(Nothing)
            Dim err As ASObject = New ASObject
            Dim postData As String = ""

            Try
                ' $top=1 caps the reply at one match; spaces in the filter are written as plus
                ' signs and the value itself is not URL encoded.
                postData = "?$top=1"
                ' Single quotes are doubled for OData, so P'1 becomes taxCode+eq+'P''1' and AB10
                ' gives ?$top=1&$filter=taxCode+eq+'AB10'.
                postData &= "&$filter=taxCode+eq+'" & Replace(taxCode, "'", "''") & "'"
                resp = sendAvalaraRequest(url, postData, Nothing, Framework.HTTPService.HTTPMethod.HTTP_GET)
                Return resp
            Catch ex As Exception
                err.Add("error", "UNKNOWN_AVATAX_ERROR(validateTaxCode)")
                err.Add("error_message", ex.Message)
                Return New AvaTaxResponse(err)
            End Try
        End Function

        '============================================================
        ' FUNCTION validateCompany
        ' Descr: Check if the given company has been set up properly in Avalara
        ' Return:  AvaTaxReponse object
        ' API Doc: https://developer.avalara.com/api-reference/avatax/rest/v2/methods/Companies/ListCompanies/
        '============================================================
        Public Function validateCompany(companyCode As String) As AvaTaxResponse
            ' overrideCompany reads @recordsetCount from this reply to decide whether a company
            ' with the code exists.
            Dim url As String = AVATAX_BASE_URL & "/api/v2/companies"
            Dim resp As AvaTaxResponse = New AvaTaxResponse(Nothing)
            Dim err As ASObject = New ASObject
            Dim postData As String = ""

            'OData UrlOption
            postData = "?$filter=companyCode+eq+'" & Replace(companyCode.ToUpper(), "'", "''") & "'"

            ' The code is upper-cased before filtering, so "abc" becomes
            ' ?$filter=companyCode+eq+'ABC'; this string is built before the Try.
            Try
                resp = sendAvalaraRequest(url, postData, Nothing, Framework.HTTPService.HTTPMethod.HTTP_GET)
                Return resp
            Catch ex As Exception
                err.Add("error", "UNKNOWN_AVATAX_ERROR(validateCompany)")
                err.Add("error_message", ex.Message)
                Return New AvaTaxResponse(err)
            End Try
        End Function

        ''' <summary>
        ''' Builds a create request from invoiceHeader and invoiceLines with the company code as it
        ''' stands, without calling overrideCompany, and posts it through sendAvalaraRequest, which
        ''' does not resend a POST.
        ''' </summary>
        Public Function createSalesTaxTransaction(invoice As ASObject, Optional ByVal commitTransaction As Boolean = False) As AvaTaxResponse
            Dim url As String = AVATAX_BASE_URL & "/api/v2/transactions/create"
            Dim resp As AvaTaxResponse = New AvaTaxResponse(Nothing)
            Dim err As ASObject = New ASObject
            Dim postData As String = ""

            Try
                Dim infoHeader As ASObject = invoice("invoiceHeader")
                Dim postObj As ASObject = New ASObject
                postObj.Add("type", "SalesInvoice")
                ' InvoiceNumber becomes the document code that commit, uncommit, lookup and void
                ' later place in the URL.
                postObj.Add("code", infoHeader("InvoiceNumber"))
                postObj.Add("companyCode", AVATAX_COMPANY_CODE)
                If commitTransaction Then
                    ' This is a committed transaction so we want the recording date to be the same as the date that it gets billed
                    postObj.Add("date", infoHeader("CommissionBatchDate"))
                Else
                    ' Tax transaction should be pulled based upon the sales tax doc date
                    postObj.Add("date", infoHeader("SalesTaxDocDate"))
                End If
                postObj.Add("customerCode", infoHeader("Client_ContractID"))
                ' VB And and Or evaluate every operand, so TaxExemptionExpires is compared even
                ' when TaxExempt is 0. With TaxExempt 1, an expiry already past and override 0, no
                ' entityUseCode is sent; with override 1 it is sent whatever the expiry.
                If infoHeader("TaxExempt") = 1 And (infoHeader("TaxExemptionExpires") > Date.Now Or infoHeader("TaxExemptionExpiresOverride") = 1) Then
                    postObj.Add("entityUseCode", infoHeader("TaxExemptionReasonCode"))
                End If

                ' Addresses is an array of 2: shipFrom and shipTo
                'Default ship from address:
                Dim fromAddress As New ASObject
                ' The ship-from address is the same for every invoice on this path; only ship-to
                ' comes from the header.
                fromAddress.Add("line1", "100 Example Ave")
                fromAddress.Add("city", "Sampletown")
                fromAddress.Add("region", "NJ")
                fromAddress.Add("country", "US")
                fromAddress.Add("postalCode", "00000-0000")
                Dim shipTo As New ASObject
                shipTo.Add("line1", infoHeader("Address1"))
                shipTo.Add("line2", infoHeader("Address2"))
                shipTo.Add("line3", infoHeader("Address3"))
                shipTo.Add("city", infoHeader("City"))
                shipTo.Add("region", infoHeader("State"))
                shipTo.Add("country", infoHeader("Country"))
                shipTo.Add("postalCode", infoHeader("PostalCode"))
                Dim addresses As New ASObject
                addresses.Add("shipFrom", fromAddress)
                addresses.Add("shipTo", shipTo)
                postObj.Add("addresses", addresses)

                ' The flag is sent as the string "True" or "False" produced by Boolean.ToString.
                postObj.Add("commit", commitTransaction.ToString())
                postObj.Add("currencyCode", "USD")
                postObj.Add("description", infoHeader("HeaderComment"))

                Dim lineItem As ASObject
                Dim lineItems As ArrayList = New ArrayList
                ' Lines are numbered from 1 in list order, so three invoice lines become "1", "2"
                ' and "3"; with quantity fixed at 1, amount carries the full line value.
                For i As Integer = 0 To invoice("invoiceLines").length - 1 Step 1
                    lineItem = New ASObject
                    lineItem.Add("number", (i + 1).ToString)
                    lineItem.Add("quantity", "1") 'hard-coding for now
                    lineItem.Add("amount", invoice("invoiceLines")(i)("Amount"))
                    ' ExternalProductCode supplies the AvaTax tax code, and ProductCode the item
                    ' code.
                    lineItem.Add("taxCode", invoice("invoiceLines")(i)("ExternalProductCode"))
                    lineItem.Add("itemCode", invoice("invoiceLines")(i)("ProductCode"))
                    lineItem.Add("description", invoice("invoiceLines")(i)("Subject"))
                    lineItems.Add(lineItem)
                Next
                postObj.Add("lines", lineItems.ToArray())

                ' Add a required tax date override.  The commission batch date can be set to a date after the current sales tax doc date period (and is the date that 
                ' we want it to bill on) so to keep the transaction recording accurate on the Avalara side, we are telling them to use a more reliable date for recording the transaction
                Dim taxOverride As New ASObject
                taxOverride.Add("type", "taxDate")
                ' SalesTaxDate sets the tax calculation date while the date field above sets the
                ' document date.
                taxOverride.Add("taxDate", infoHeader("SalesTaxDate"))
                taxOverride.Add("reason", "Keeping tax date separate from doc date for reporting")
                postObj.Add("taxOverride", taxOverride)

                ' encodedContentLength is True here, as for the other JSON bodies; commit and
                ' uncommit pass False.
                resp = sendAvalaraRequest(url, postData, postObj, Framework.HTTPService.HTTPMethod.HTTP_POST, True)
                Return resp
            Catch ex As Exception
                err.Add("error", "UNKNOWN_AVATAX_ERROR(createSalesTaxTransaction)")
                err.Add("error_message", ex.Message)
                Return New AvaTaxResponse(err)
            End Try
        End Function

        ''' <summary>
        ''' Builds the create request from invoiceHeader, fromAddress, toAddress and the expenses,
        ''' labor and manualLines lists, after overrideCompany has settled the company code. Line
        ''' numbers are the source rows' Key values, which deleteTransactionLines later takes as its
        ''' comma-separated list.
        ''' </summary>
        Public Function createSalesTaxTransactionDORLEMEX(invoice As ASObject, Optional ByVal commitTransaction As Boolean = False) As AvaTaxResponse
            Dim url As String = AVATAX_BASE_URL & "/api/v2/transactions/create"
            Dim resp As AvaTaxResponse = New AvaTaxResponse(Nothing)
            Dim err As ASObject = New ASObject
            Dim postData As String = ""

            ' Runs before the body is built, so companyCode below holds the GL company's code when
            ' it was validated; an error from the check is returned without sending anything.
            resp = overrideCompany()
            If resp.hasError Then
                Return resp
            End If

            Try
                Dim infoHeader As ASObject = invoice("invoiceHeader")
                Dim fromAddress As ASObject = invoice("fromAddress")
                Dim toAddress As ASObject = invoice("toAddress")
                Dim postObj As ASObject = New ASObject
                ' The document type follows the company's doc-recording flag. The same switch is
                ' repeated in addTransactionLines, deleteTransactionLines and
                ' adjustTransactionDORLEMEX, so every call on one invoice uses the same type.
                If AVATAX_DOC_RECORDING_DISABLED Then
                    postObj.Add("type", "SalesOrder")
                Else
                    postObj.Add("type", "SalesInvoice")
                End If
                postObj.Add("code", infoHeader("InvoiceNumber"))
                postObj.Add("companyCode", AVATAX_COMPANY_CODE)
                ' Unlike createSalesTaxTransaction, the document date is InvoiceDate whatever the
                ' commit flag, and no tax date override is sent.
                postObj.Add("date", infoHeader("InvoiceDate"))

                postObj.Add("customerCode", infoHeader("ClientID"))
                ' Only the first character of the exemption reason is sent, so "A - Federal" sends
                ' "A"; the length test keeps Substring from running on a reason with no
                ' characters.
                If u.OverrideBlank(infoHeader("AvalaraTaxExempt"), 0) = 1 And u.OverrideBlank(infoHeader("AvalaraTaxExemptReason"), "").Length >= 1 Then
                    postObj.Add("entityUseCode", infoHeader("AvalaraTaxExemptReason").ToString.Substring(0, 1))
                End If

                ' Addresses is an array of 2: shipFrom and shipTo
                Dim addresses As New ASObject
                ' shipFrom is kept in its own variable because the per-line address loop below
                ' reuses this same object.
                Dim shipFrom As New ASObject
                shipFrom.Add("line1", fromAddress("Address1"))
                shipFrom.Add("line2", fromAddress("Address2"))
                shipFrom.Add("line3", fromAddress("Address3"))
                shipFrom.Add("city", fromAddress("City"))
                shipFrom.Add("region", fromAddress("State"))
                shipFrom.Add("country", fromAddress("Country"))
                shipFrom.Add("postalCode", fromAddress("PostalCode"))
                Dim shipTo As New ASObject
                shipTo.Add("line1", toAddress("Address1"))
                shipTo.Add("line2", toAddress("Address2"))
                shipTo.Add("line3", toAddress("Address3"))
                shipTo.Add("city", toAddress("City"))
                shipTo.Add("region", toAddress("State"))
                shipTo.Add("country", toAddress("Country"))
                shipTo.Add("postalCode", toAddress("PostalCode"))
                addresses.Add("shipFrom", shipFrom)
                addresses.Add("shipTo", shipTo)
                postObj.Add("addresses", addresses)

                ' As in createSalesTaxTransaction, commit goes out as the string "True" or
                ' "False".
                postObj.Add("commit", commitTransaction.ToString())
                postObj.Add("currencyCode", "USD")
                postObj.Add("description", infoHeader("HeaderComment"))

                ' Line items for expenses, labor, manualLines
                Dim lines As ArrayList = New ArrayList
                Dim lineItem As ASObject

                ' Add the expenses (current and unbilled) invoice lines
                Dim expenseLines As ArrayList = New ArrayList
                ' expenses and labor are required here; only manualLines may be Nothing.
                ' adjustTransactionDORLEMEX accepts Nothing for all three.
                For i As Integer = 0 To invoice("expenses").length - 1 Step 1
                    lineItem = New ASObject
                    ' Key becomes the line number, and Quantity and AmountBilled are sent as
                    ' given. Type 5 with BilledItem 12 gives item code "5|12".
                    lineItem.Add("number", invoice("expenses")(i)("Key"))
                    lineItem.Add("quantity", invoice("expenses")(i)("Quantity"))
                    lineItem.Add("amount", invoice("expenses")(i)("AmountBilled"))
                    lineItem.Add("taxCode", invoice("expenses")(i)("AvalaraTaxCode"))
                    lineItem.Add("itemCode", invoice("expenses")(i)("Type") & "|" & invoice("expenses")(i)("BilledItem"))
                    lineItem.Add("description", invoice("expenses")(i)("BilledItemID") & "-" & invoice("expenses")(i)("BilledItemName"))
                    ' A TaxAddress is carried on the line as lineAddress and turned into
                    ' line-level addresses once all three lists have been read.
                    If Not invoice("expenses")(i)("TaxAddress") Is Nothing Then lineItem.Add("lineAddress", invoice("expenses")(i)("TaxAddress"))
                    lines.Add(lineItem)
                Next

                Dim laborLines As ArrayList = New ArrayList
                For i As Integer = 0 To invoice("labor").length - 1 Step 1
                    lineItem = New ASObject
                    lineItem.Add("number", invoice("labor")(i)("Key"))
                    ' Labor lines use billed hours as quantity and a tService| prefix, so
                    ' BilledService 40 gives item code "tService|40".
                    lineItem.Add("quantity", invoice("labor")(i)("BilledHours"))
                    lineItem.Add("amount", invoice("labor")(i)("BilledAmount"))
                    lineItem.Add("taxCode", invoice("labor")(i)("AvalaraTaxCode"))
                    lineItem.Add("itemCode", "tService|" & invoice("labor")(i)("BilledService"))
                    lineItem.Add("description", invoice("labor")(i)("BilledServiceCode") & "-" & invoice("labor")(i)("BilledServiceDescription"))
                    If Not invoice("labor")(i)("TaxAddress") Is Nothing Then lineItem.Add("lineAddress", invoice("labor")(i)("TaxAddress"))
                    lines.Add(lineItem)
                Next

                ' Add the manual lines with Line Type of "Sales Tax"
                If invoice("manualLines") IsNot Nothing Then
                    Dim normalLines As ArrayList = New ArrayList
                    For i As Integer = 0 To invoice("manualLines").length - 1 Step 1
                        If invoice("manualLines")(i)("LineType") = 2 Then
                            lineItem = New ASObject
                            lineItem.Add("number", invoice("manualLines")(i)("Key"))
                            lineItem.Add("quantity", invoice("manualLines")(i)("Quantity"))
                            lineItem.Add("amount", invoice("manualLines")(i)("TotalAmount"))
                            lineItem.Add("taxCode", invoice("manualLines")(i)("AvalaraTaxCode"))
                            ' Fallbacks chain: a blank Entity gives "MN", a blank EntityKey falls
                            ' back to LineNumber and then to "0". With Entity and EntityKey blank
                            ' and LineNumber 3, the item code is "MN|3".
                            lineItem.Add("itemCode", u.OverrideBlank(invoice("manualLines")(i)("Entity"), "MN") & "|" & u.OverrideBlank(invoice("manualLines")(i)("EntityKey"), u.OverrideBlank(invoice("manualLines")(i)("LineNumber"), "0")))
                            ' The description falls back the same way: ItemID to "MN", ItemName to
                            ' LineSubject and then to "0".
                            lineItem.Add("description", u.OverrideBlank(invoice("manualLines")(i)("ItemID"), "MN") & "-" & u.OverrideBlank(invoice("manualLines")(i)("ItemName"), u.OverrideBlank(invoice("manualLines")(i)("LineSubject"), "0")))
                            If Not invoice("manualLines")(i)("TaxAddress") Is Nothing Then lineItem.Add("lineAddress", invoice("manualLines")(i)("TaxAddress"))
                            lines.Add(lineItem)
                        End If
                    Next
                End If

                ' If a line has multiple addresses/locations (indicated by having a lineAddress object) we need to account for them
                ' Once we hit the API call in the transaction, we handle line address processing
                For Each line As ASObject In lines
                    ' Lines with no TaxAddress, or an empty one, get no addresses key and take the
                    ' document-level addresses.
                    If Not line("lineAddress") Is Nothing Then
                        If line("lineAddress").Count > 0 Then
                            ' Add a shipTo
                            Dim lineShipTo As New ASObject
                            Dim lineaddresses As New ASObject
                            lineShipTo.Add("line1", line("lineAddress")("Address1"))
                            lineShipTo.Add("line2", line("lineAddress")("Address2"))
                            lineShipTo.Add("line3", line("lineAddress")("Address3"))
                            lineShipTo.Add("city", line("lineAddress")("City"))
                            lineShipTo.Add("region", line("lineAddress")("State"))
                            lineShipTo.Add("country", line("lineAddress")("Country"))
                            lineShipTo.Add("postalCode", line("lineAddress")("PostalCode"))
                            lineaddresses.Add("shipTo", lineShipTo)
                            ' Each line-level block pairs its own ship-to with the same shipFrom
                            ' object built for the document.
                            lineaddresses.Add("shipFrom", shipFrom)
                            ' The lineAddress entry stays on the line and is serialized alongside
                            ' the new addresses key.
                            line.Add("addresses", lineaddresses)
                        End If
                    End If
                Next

                postObj.Add("lines", lines.ToArray())

                resp = sendAvalaraRequest(url, postData, postObj, Framework.HTTPService.HTTPMethod.HTTP_POST, True)
                Return resp
            Catch ex As Exception
                err.Add("error", "UNKNOWN_AVATAX_ERROR(createSalesTaxTransaction)")
                err.Add("error_message", ex.Message)
                Return New AvaTaxResponse(err)
            End Try
        End Function

        ' Description: Add transaction line items. Should be used for transactions that are not committed and having line items added by the user.
        ' Reference docs: https://developer.avalara.com/api-reference/avatax/rest/v2/methods/Transactions/AddLines/
        Public Function addTransactionLines(invoice As ASObject, transactionCode As String) As AvaTaxResponse
            ' invoiceLines is sent as it comes, so the caller must supply objects already in
            ' AvaTax line shape; transactionCode names the existing document, and companyCode is
            ' read after overrideCompany.
            Dim url As String = AVATAX_BASE_URL & "/api/v2/companies/transactions/lines/add"
            Dim resp As AvaTaxResponse = New AvaTaxResponse(Nothing)
            Dim err As ASObject = New ASObject
            Dim postData As String = ""
            resp = overrideCompany()
            If resp.hasError Then
                Return resp
            End If
            Try
                Dim infoHeader As ASObject = invoice("invoiceHeader")
                Dim postObj As ASObject = New ASObject
                If AVATAX_DOC_RECORDING_DISABLED Then
                    postObj.Add("documentType", "SalesOrder")
                Else
                    postObj.Add("documentType", "SalesInvoice")
                End If
                postObj.Add("companyCode", AVATAX_COMPANY_CODE)
                postObj.Add("transactionCode", transactionCode)
                ' invoiceLines must offer ToArray, as an ArrayList does; a missing list throws
                ' here and returns the generic error.
                postObj.Add("lines", invoice("invoiceLines").ToArray())
                resp = sendAvalaraRequest(url, postData, postObj, Framework.HTTPService.HTTPMethod.HTTP_POST, True)
                Return resp
            Catch ex As Exception
                err.Add("error", "UNKNOWN_AVATAX_ERROR(createSalesTaxTransaction)")
                err.Add("error_message", ex.Message)
                Return New AvaTaxResponse(err)
            End Try
        End Function

        ' Description: Remove transaction line items. Should be used for transactions that are not committed and having line items added by the user.
        ' Reference docs: https://developer.avalara.com/api-reference/avatax/rest/v2/methods/Transactions/DeleteLines/
        Public Function deleteTransactionLines(avalaraLineKeys As String, invoiceNumber As String) As AvaTaxResponse
            Dim url As String = AVATAX_BASE_URL & "/api/v2/companies/transactions/lines/delete"
            Dim resp As AvaTaxResponse = New AvaTaxResponse(Nothing)
            Dim err As ASObject = New ASObject
            Dim postData As String = ""
            resp = overrideCompany()
            If resp.hasError Then
                Return resp
            End If
            Try
                Dim postObj As ASObject = New ASObject

                If AVATAX_DOC_RECORDING_DISABLED Then
                    postObj.Add("documentType", "SalesOrder")
                Else
                    postObj.Add("documentType", "SalesInvoice")
                End If
                postObj.Add("companyCode", AVATAX_COMPANY_CODE)
                postObj.Add("transactionCode", invoiceNumber)
                ' Keys are split on commas without trimming, so "12,15" gives "12" and "15" while
                ' "12, 15" gives a second key " 15". They must match the line numbers sent when
                ' the lines were created.
                postObj.Add("lines", avalaraLineKeys.Split(","c))
                resp = sendAvalaraRequest(url, postData, postObj, Framework.HTTPService.HTTPMethod.HTTP_POST, True)
                Return resp
            Catch ex As Exception
                err.Add("error", "UNKNOWN_AVATAX_ERROR(createSalesTaxTransaction)")
                err.Add("error_message", ex.Message)
                Return New AvaTaxResponse(err)
            End Try
        End Function

        ''' <summary>
        ''' Builds the same document as createSalesTaxTransaction but posts it wrapped as
        ''' createTransactionModel to createoradjust, with the company code as it stands and no
        ''' overrideCompany call.
        ''' </summary>
        Public Function adjustTransaction(invoice As ASObject) As AvaTaxResponse
            Dim infoHeader As ASObject = invoice("invoiceHeader")
            ' Using (POST) createoradjust
            Dim url As String = AVATAX_BASE_URL & "/api/v2/transactions/createoradjust"
            Dim resp As AvaTaxResponse = New AvaTaxResponse(Nothing)
            Dim err As ASObject = New ASObject
            Dim postData As String = ""

            Try
                Dim postObj As ASObject = New ASObject
                postObj.Add("type", "SalesInvoice")
                postObj.Add("code", infoHeader("InvoiceNumber"))
                postObj.Add("companyCode", AVATAX_COMPANY_CODE)
                ' A fixed date literal replaces the header dates here; the tax override below
                ' still sets the tax date from SalesTaxDate.
                postObj.Add("date", "2020-04-01 00:00:00") ' Default date while adjusting
                postObj.Add("customerCode", infoHeader("Client_ContractID"))
                If infoHeader("TaxExempt") = 1 And (infoHeader("TaxExemptionExpires") > Date.Now Or infoHeader("TaxExemptionExpiresOverride") = 1) Then
                    postObj.Add("entityUseCode", infoHeader("TaxExemptionReasonCode"))
                End If

                ' Addresses is an array of 2: shipFrom and shipTo
                Dim addresses As New ASObject
                'Default ship from address:
                Dim fromAddress As New ASObject
                fromAddress.Add("line1", "100 Example Ave")
                fromAddress.Add("city", "Sampletown")
                fromAddress.Add("region", "NJ")
                fromAddress.Add("country", "US")
                fromAddress.Add("postalCode", "00000-0000")
                Dim shipTo As New ASObject
                shipTo.Add("line1", infoHeader("Address1"))
                shipTo.Add("line2", infoHeader("Address2"))
                shipTo.Add("line3", infoHeader("Address3"))
                shipTo.Add("city", infoHeader("City"))
                shipTo.Add("region", infoHeader("State"))
                shipTo.Add("country", infoHeader("Country"))
                shipTo.Add("postalCode", infoHeader("PostalCode"))
                addresses.Add("shipFrom", fromAddress)
                addresses.Add("shipTo", shipTo)
                postObj.Add("addresses", addresses)

                ' Always sent committed, unlike createSalesTaxTransaction whose commit flag comes
                ' from its argument.
                postObj.Add("commit", "True")
                postObj.Add("currencyCode", "USD")
                postObj.Add("description", infoHeader("HeaderComment"))

                Dim lineItem As ASObject
                Dim lineItems As ArrayList = New ArrayList
                For i As Integer = 0 To invoice("invoiceLines").length - 1 Step 1
                    lineItem = New ASObject
                    lineItem.Add("number", (i + 1).ToString)
                    lineItem.Add("quantity", "1") 'hard-coding for now
                    lineItem.Add("amount", invoice("invoiceLines")(i)("Amount"))
                    lineItem.Add("taxCode", invoice("invoiceLines")(i)("ExternalProductCode"))
                    lineItem.Add("itemCode", invoice("invoiceLines")(i)("ProductCode"))
                    lineItem.Add("description", invoice("invoiceLines")(i)("Subject"))
                    lineItems.Add(lineItem)
                Next
                postObj.Add("lines", lineItems.ToArray())

                ' Add a required tax date override.  The commission batch date can be set to a date after the current sales tax doc date period (and is the date that 
                ' we want it to bill on) so to keep the transaction recording accurate on the Avalara side, we are telling them to use a more reliable date for recording the transaction
                Dim taxOverride As New ASObject
                taxOverride.Add("type", "taxDate")
                taxOverride.Add("taxDate", infoHeader("SalesTaxDate"))
                taxOverride.Add("reason", "Keeping tax date separate from doc date for reporting")
                postObj.Add("taxOverride", taxOverride)

                ' Finally add the postObj as the param to the (createTransactionModel) object which will be the final POST data
                Dim adjustTransObj As New ASObject
                adjustTransObj.Add("adjustmentReason", "Other") 'adjustment reason should be either following: "PriceAdjusted" "ItemReturned", "ItemAbandoned", "BadDebt","Other"
                adjustTransObj.Add("adjustmentDescription", "Transaction was adjusted to get pulled into Avalara reporting") 'If adjustmentReason="Other" then this should be a unique description
                ' The reason and description sit beside createTransactionModel, which carries the
                ' whole document.
                adjustTransObj.Add("createTransactionModel", postObj)

                ' Now POST the transaction to Avalara (phase1 = adding the record to the Avalara side)
                resp = sendAvalaraRequest(url, postData, adjustTransObj, Framework.HTTPService.HTTPMethod.HTTP_POST, True)
                Return resp

            Catch ex As Exception
                err.Add("error", "UNKNOWN_AVATAX_ERROR(adjustSalesTaxTransaction)")
                err.Add("error_message", ex.Message)
                Return New AvaTaxResponse(err)
            End Try
        End Function

        ''' <summary>
        ''' Follows createSalesTaxTransactionDORLEMEX with three differences: each of expenses,
        ''' labor and manualLines may be Nothing, TaxAddress is not read so no line-level addresses
        ''' are sent, and commit is the Boolean False rather than a string. The adjustment reason
        ''' and description come from the invoice, with the defaults used when blank.
        ''' </summary>
        Public Function adjustTransactionDORLEMEX(invoice As ASObject) As AvaTaxResponse
            ' Using (POST) createoradjust
            Dim url As String = AVATAX_BASE_URL & "/api/v2/transactions/createoradjust"
            Dim resp As AvaTaxResponse = New AvaTaxResponse(Nothing)
            Dim err As ASObject = New ASObject
            Dim postData As String = ""
            ' Must run before the body is built so that companyCode below holds the validated GL
            ' company code.
            resp = overrideCompany()
            If resp.hasError Then
                Return resp
            End If
            Try
                Dim infoHeader As ASObject = invoice("invoiceHeader")
                Dim fromAddress As ASObject = invoice("fromAddress")
                Dim toAddress As ASObject = invoice("toAddress")
                Dim postObj As ASObject = New ASObject
                If AVATAX_DOC_RECORDING_DISABLED Then
                    postObj.Add("type", "SalesOrder")
                Else
                    postObj.Add("type", "SalesInvoice")
                End If
                postObj.Add("code", infoHeader("InvoiceNumber"))
                postObj.Add("companyCode", AVATAX_COMPANY_CODE)
                postObj.Add("date", infoHeader("InvoiceDate"))
                postObj.Add("customerCode", infoHeader("ClientID"))
                If u.OverrideBlank(infoHeader("AvalaraTaxExempt"), 0) = 1 And u.OverrideBlank(infoHeader("AvalaraTaxExemptReason"), "").Length >= 1 Then
                    postObj.Add("entityUseCode", infoHeader("AvalaraTaxExemptReason").ToString.Substring(0, 1))
                End If

                ' Addresses is an array of 2: shipFrom and shipTo
                Dim addresses As New ASObject
                Dim shipFrom As New ASObject
                shipFrom.Add("line1", fromAddress("Address1"))
                shipFrom.Add("line2", fromAddress("Address2"))
                shipFrom.Add("line3", fromAddress("Address3"))
                shipFrom.Add("city", fromAddress("City"))
                shipFrom.Add("region", fromAddress("State"))
                shipFrom.Add("country", fromAddress("Country"))
                shipFrom.Add("postalCode", fromAddress("PostalCode"))

                Dim shipTo As New ASObject
                shipTo.Add("line1", toAddress("Address1"))
                shipTo.Add("line2", toAddress("Address2"))
                shipTo.Add("line3", toAddress("Address3"))
                shipTo.Add("city", toAddress("City"))
                shipTo.Add("region", toAddress("State"))
                shipTo.Add("country", toAddress("Country"))
                shipTo.Add("postalCode", toAddress("PostalCode"))
                addresses.Add("shipFrom", shipFrom)
                addresses.Add("shipTo", shipTo)
                postObj.Add("addresses", addresses)

                postObj.Add("commit", False)
                postObj.Add("currencyCode", "USD")
                postObj.Add("description", infoHeader("HeaderComment"))

                Dim lineItem As ASObject
                Dim lines As ArrayList = New ArrayList
                ' A list that is Nothing is skipped, so an invoice carrying only labor lines still
                ' posts.
                If Not invoice("expenses") Is Nothing Then
                    Dim otherLines As ArrayList = New ArrayList
                    For i As Integer = 0 To invoice("expenses").length - 1 Step 1
                        lineItem = New ASObject
                        lineItem.Add("number", invoice("expenses")(i)("Key"))
                        lineItem.Add("quantity", invoice("expenses")(i)("Quantity"))
                        lineItem.Add("amount", invoice("expenses")(i)("AmountBilled"))
                        lineItem.Add("taxCode", invoice("expenses")(i)("AvalaraTaxCode"))
                        lineItem.Add("itemCode", invoice("expenses")(i)("Type") & "|" & invoice("expenses")(i)("BilledItem"))
                        lineItem.Add("description", invoice("expenses")(i)("BilledItemID") & "-" & invoice("expenses")(i)("BilledItemName"))
                        lines.Add(lineItem)
                    Next
                End If
                If Not invoice("labor") Is Nothing Then
                    Dim laborLines As ArrayList = New ArrayList
                    For i As Integer = 0 To invoice("labor").length - 1 Step 1
                        lineItem = New ASObject
                        lineItem.Add("number", invoice("labor")(i)("Key"))
                        lineItem.Add("quantity", invoice("labor")(i)("BilledHours"))
                        lineItem.Add("amount", invoice("labor")(i)("BilledAmount"))
                        lineItem.Add("taxCode", invoice("labor")(i)("AvalaraTaxCode"))
                        lineItem.Add("itemCode", "tService|" & invoice("labor")(i)("BilledService"))
                        lineItem.Add("description", invoice("labor")(i)("BilledServiceCode") & "-" & invoice("labor")(i)("BilledServiceDescription"))
                        lines.Add(lineItem)
                    Next
                End If
                If Not invoice("manualLines") Is Nothing Then
                    Dim manualLineList As ArrayList = New ArrayList
                    For i As Integer = 0 To invoice("manualLines").length - 1 Step 1
                        If invoice("manualLines")(i)("LineType") = 2 Then
                            lineItem = New ASObject
                            lineItem.Add("number", invoice("manualLines")(i)("Key"))
                            lineItem.Add("quantity", invoice("manualLines")(i)("Quantity"))
                            lineItem.Add("amount", invoice("manualLines")(i)("TotalAmount"))
                            lineItem.Add("taxCode", invoice("manualLines")(i)("AvalaraTaxCode"))
                            lineItem.Add("itemCode", u.OverrideBlank(invoice("manualLines")(i)("Entity"), "MN") & "|" & u.OverrideBlank(invoice("manualLines")(i)("EntityKey"), u.OverrideBlank(invoice("manualLines")(i)("LineNumber"), "0")))
                            lineItem.Add("description", u.OverrideBlank(invoice("manualLines")(i)("ItemID"), "MN") & "-" & u.OverrideBlank(invoice("manualLines")(i)("ItemName"), u.OverrideBlank(invoice("manualLines")(i)("LineSubject"), "0")))
                            lines.Add(lineItem)
                        End If
                    Next
                End If
                postObj.Add("lines", lines.ToArray())

                ' Finally add the postObj as the param to the (createTransactionModel) object which will be the final POST data
                Dim adjustTransObj As New ASObject
                adjustTransObj.Add("adjustmentReason", u.OverrideBlank(invoice("adjustmentReason"), "Other")) 'adjustment reason should be either following: "PriceAdjusted" "ItemReturned", "ItemAbandoned", "BadDebt","Other"
                adjustTransObj.Add("adjustmentDescription", u.OverrideBlank(invoice("adjustmentDescription"), "Transaction was adjusted to get pulled into Avalara reporting")) 'If adjustmentReason="Other" then this should be a unique description
                adjustTransObj.Add("createTransactionModel", postObj)

                ' Now POST the transaction to Avalara (phase1 = adding the record to the Avalara side)
                resp = sendAvalaraRequest(url, postData, adjustTransObj, Framework.HTTPService.HTTPMethod.HTTP_POST, True)
                Return resp
            Catch ex As Exception
                err.Add("error", "UNKNOWN_AVATAX_ERROR(adjustTransactionDORLEMEX)")
                err.Add("error_message", ex.Message)
                Return New AvaTaxResponse(err)
            End Try
        End Function

        ''' <summary>
        ''' Expects InvoiceNumber at the top level of invoice, not under invoiceHeader. The URL is
        ''' built after overrideCompany because it embeds the company code, and the number is URL
        ''' encoded so that "A/1" stays one path segment as "A%2f1".
        ''' </summary>
        Public Function commitTransaction(invoice As ASObject) As AvaTaxResponse
            ' Using (POST) commit
            Dim resp As AvaTaxResponse = New AvaTaxResponse(Nothing)
            resp = overrideCompany()
            If resp.hasError Then
                Return resp
            End If
            Dim urlBase As String = AVATAX_BASE_URL & "/api/v2/companies/" & AVATAX_COMPANY_CODE & "/transactions/"
            Dim url As String = urlBase & System.Web.HttpUtility.UrlEncode(invoice("InvoiceNumber")) & "/commit"
            Dim err As ASObject = New ASObject
            Dim postData As String = ""

            Try
                Dim commitObj As ASObject = New ASObject
                commitObj.Add("commit", "true")
                ' encodedContentLength is False for commit and uncommit, unlike the create and
                ' adjust bodies.
                resp = sendAvalaraRequest(url, postData, commitObj, Framework.HTTPService.HTTPMethod.HTTP_POST, False)
                Return resp
            Catch ex As Exception
                err.Add("error", "UNKNOWN_AVATAX_ERROR(commitTransaction)")
                err.Add("error_message", ex.Message)
                Return New AvaTaxResponse(err)
            End Try
        End Function

        ''' <summary>
        ''' Same flow as commitTransaction against the uncommit path, again reading InvoiceNumber
        ''' from the top level of invoice.
        ''' </summary>
        Public Function uncommitTransaction(invoice As ASObject) As AvaTaxResponse
            Dim resp As AvaTaxResponse = New AvaTaxResponse(Nothing)
            resp = overrideCompany()
            If resp.hasError Then
                Return resp
            End If
            Dim urlBase As String = AVATAX_BASE_URL & "/api/v2/companies/" & AVATAX_COMPANY_CODE & "/transactions/"
            Dim url As String = urlBase & System.Web.HttpUtility.UrlEncode(invoice("InvoiceNumber")) & "/uncommit"
            Dim err As ASObject = New ASObject
            Dim postData As String = ""

            Try
                Dim commitObj As ASObject = New ASObject
                commitObj.Add("commit", "true") 'false wasn't working as a flag here; the record has to be deleted/voided on the Avalara side before recreating it with "commit = false"
                resp = sendAvalaraRequest(url, postData, commitObj, Framework.HTTPService.HTTPMethod.HTTP_POST, False)
                Return resp
            Catch ex As Exception
                err.Add("error", "UNKNOWN_AVATAX_ERROR(uncommitTransaction)")
                err.Add("error_message", ex.Message)
                Return New AvaTaxResponse(err)
            End Try
        End Function

        ''' <summary>
        ''' voidTransaction treats any error from this lookup as a missing document, so it must be
        ''' reached with the same code the document was created under.
        ''' </summary>
        Public Function getTransactionByCode(newCode As String) As AvaTaxResponse
            ' Uses the New code to find if a transaction exists
            Dim resp As AvaTaxResponse = New AvaTaxResponse(Nothing)
            resp = overrideCompany()
            If resp.hasError Then
                Return resp
            End If
            Dim url As String = AVATAX_BASE_URL & "/api/v2/companies/" & AVATAX_COMPANY_CODE & "/transactions/" & System.Web.HttpUtility.UrlEncode(newCode)
            Dim err As ASObject = New ASObject
            Dim postData As String = ""

            Try
                ' As a GET, a failed lookup is sent a second time by sendAvalaraRequest before an
                ' error comes back.
                resp = sendAvalaraRequest(url, postData, Nothing, Framework.HTTPService.HTTPMethod.HTTP_GET, False)
                Return resp
            Catch ex As Exception
                err.Add("error", "UNKNOWN_AVATAX_ERROR(getTransactionByCode)")
                err.Add("error_message", ex.Message)
                Return New AvaTaxResponse(err)
            End Try
        End Function

        ''' <summary>
        ''' oldCode goes into the URL and newCode into the body; after a successful rename, later
        ''' calls must use newCode to reach the document.
        ''' </summary>
        Public Function changeTransactionCode(oldCode As String, newCode As String) As AvaTaxResponse
            Dim resp As AvaTaxResponse = New AvaTaxResponse(Nothing)
            resp = overrideCompany()
            If resp.hasError Then
                Return resp
            End If
            Dim err As ASObject = New ASObject
            Dim postData As String = ""
            Dim url As String = AVATAX_BASE_URL & "/api/v2/companies/" & AVATAX_COMPANY_CODE & "/transactions/" & System.Web.HttpUtility.UrlEncode(oldCode) & "/changecode"

            Dim postObj As ASObject = New ASObject
            postObj.Add("newCode", newCode)

            Try
                resp = sendAvalaraRequest(url, postData, postObj, Framework.HTTPService.HTTPMethod.HTTP_POST, True)
                Return resp
            Catch ex As Exception
                err.Add("error", "UNKNOWN_AVATAX_ERROR(changeTransactionCode)")
                err.Add("error_message", ex.Message)
                Return New AvaTaxResponse(err)
            End Try
        End Function

        Public Function voidTransaction(invoice As ASObject) As AvaTaxResponse
            Dim resp As AvaTaxResponse = New AvaTaxResponse(Nothing)
            ' overrideCompany runs here and again inside getTransactionByCode, so a void with a GL
            ' company key makes two company checks before the void is posted.
            resp = overrideCompany()
            If resp.hasError Then
                Return resp
            End If
            Dim err As ASObject = New ASObject
            Dim postData As String = ""
            Dim url As String = AVATAX_BASE_URL & "/api/v2/companies/" & AVATAX_COMPANY_CODE & "/transactions/" & System.Web.HttpUtility.UrlEncode(invoice("InvoiceNumber")) & "/void"
            Dim getResp As AvaTaxResponse = New AvaTaxResponse(Nothing)
            ' Any error from the lookup stops the void with a does-not-exist message, whatever the
            ' actual cause, and nothing is posted.
            getResp = getTransactionByCode(invoice("InvoiceNumber"))
            If getResp.hasError Then
                err.Add("error", "UNKNOWN_AVATAX_ERROR(changeTransactionCode)")
                err.Add("error_message", "This invoice does not exist on the Avalara side.")
                Return New AvaTaxResponse(err)
            End If

            Dim postObj As ASObject = New ASObject
            ' DocVoided is the reason code sent in the void body.
            postObj.Add("code", "DocVoided")
            Try
                resp = sendAvalaraRequest(url, postData, postObj, Framework.HTTPService.HTTPMethod.HTTP_POST, True)
                Return resp
            Catch ex As Exception
                err.Add("error", "UNKNOWN_AVATAX_ERROR(changeTransactionCode)")
                err.Add("error_message", ex.Message)
                Return New AvaTaxResponse(err)
            End Try
        End Function

        '=====================================================================================
        ' Private helper functions
        '=====================================================================================

        '============================================================
        ' FUNCTION insertAvalaraLog
        ' Descr:  Insert Avalara application log.
        '============================================================
        Public Sub insertAvalaraLog(companyKey As Int64, Optional userKey As Int64 = 0, Optional entity As String = "", Optional entityKey As Int64 = 0, Optional url As String = "", Optional methodType As String = "", Optional contentType As String = "", Optional authHeaders As String = "", Optional postData As String = "", Optional response As String = "", Optional errorMessage As String = "", Optional requestTime As DateTime = Nothing, Optional responseTime As DateTime = Nothing, Optional avalaraTransactionID As String = Nothing)
            ' Public so other code can write rows too, but nothing is written while logging is
            ' off.
            If AVATAX_LOGGING_ENABLED Then
                Dim st As New StackTrace
                ' Frame 3 counts from this method. Through sendAvalaraRequest it names the code
                ' that called the public wrapper, for example the caller of ping; from
                ' resolveAddress or getAccountConfiguration it lands one level further out.
                Dim callingApplicationID As String = st.GetFrame(3).GetMethod.DeclaringType.Name & "." & st.GetFrame(3).GetMethod.Name

                ' Keep the credentials out of the log
                Dim safeAuthHeaders As String = authHeaders
                ' The header string is the auth header, "^" and the client header, so replacing
                ' the exact auth text logs "Authorization:Basic ********^X-Avalara-Client:'...'".
                ' This match holds because no method changes the credentials after construction.
                If Not String.IsNullOrEmpty(safeAuthHeaders) Then safeAuthHeaders = safeAuthHeaders.Replace(getAuthHeader(), "Authorization:Basic ********")

                ' d belongs to the instance, so earlier parameters are cleared before this insert
                ' adds its fifteen.
                d.RemoveParameters()
                d.AddParameter("@CompanyKey", companyKey)
                d.AddParameter("@UserKey", userKey)
                d.AddParameter("@Entity", entity)
                d.AddParameter("@EntityKey", entityKey)
                d.AddParameter("@URL", url)
                d.AddParameter("@MethodType", methodType)
                d.AddParameter("@ContentType", contentType)
                d.AddParameter("@AuthHeaders", safeAuthHeaders)
                d.AddParameter("@PostData", postData)
                d.AddParameter("@Response", response)
                d.AddParameter("@ErrorMessage", errorMessage)
                ' A time not supplied arrives as Nothing, which for DateTime is DateTime.MinValue.
                d.AddParameter("@RequestTime", requestTime)
                d.AddParameter("@ResponseTime", responseTime)
                ' The transaction ID is the reply's id field where a caller passed one, otherwise
                ' Nothing.
                d.AddParameter("@AvalaraTransactionID", avalaraTransactionID)
                d.AddParameter("@CallingApplicationID", callingApplicationID)
                d.ExecNonQuery("sptAvalaraLogInsert")
            End If
        End Sub

        ''' <summary>
        ''' Basic authorization over "accountID:licenseKey" encoded as ASCII; account "ab" with key
        ''' "cd" gives "Authorization:Basic YWI6Y2Q=". Rebuilt on each call, and it must equal the
        ''' text insertAvalaraLog masks.
        ''' </summary>
        Private Function getAuthHeader() As String
            ' Username will be account ID and password will be licensekey
            Dim authText As String = AVATAX_ACCOUNT_ID & ":" & AVATAX_LICENSE_KEY
            ' Encode to Base64
            Dim authBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(authText)
            ' We have our authorization text ready for the request
            Dim authTo64 As String = System.Convert.ToBase64String(authBytes)


            Dim authHeader As String = "Authorization:Basic " & authTo64
            Return authHeader
        End Function

        Private Function getClientHeader() As String
            ' Additional client header fields are separated by a semicolon/space; the last field is the machine name
            Dim clientHeadersText As String
            ' Chosen by the AdminSite setting alone, whichever constructor built the instance.
            If u.GetAppSetting("AdminSite") = "1" Then
                ' Five fields in a fixed order: name, version, two adapter fields and machine
                ' name. The admin variant leaves the adapter fields empty, giving for example
                ' "DORLEMEX_Admin_Billing; 1.0; ; ; HOST1".
                clientHeadersText = String.Format("{0}; {1}; {2}; {3}; {4}", "DORLEMEX_Admin_Billing", "1.0", "", "", Environment.MachineName)
            Else
                ' The first four positions take fixed values in the same order as the admin
                ' variant, and the fifth the machine name.
                clientHeadersText = String.Format("{0}; {1}; {2}; {3}; {4}", "<AVALARA_PARTNER_ID>", "Evrebex", "REST", "V2", Environment.MachineName)
            End If

            ' The field list is wrapped in single quotes after the colon; callers then join this
            ' header to the auth header with "^".
            Dim clientHeader As String = "X-Avalara-Client:'" & clientHeadersText & "'"
            Return clientHeader
        End Function
    End Class
End Namespace
