' Drives a supplier booking site inside a browser control owned by the host, filling its pages
' from a host-supplied client profile. The host sets the connection, IDs, browser handle and
' active supplier, then calls CreateLogin, which hooks the login panel's buttons to Login,
' SaveLogin and Import. Login raises ProfileRequest to get the profile, adds per-passenger details
' read from the database, and posts everything as a form-encoded body to the supplier URL. Until
' that post is made, Browser_BeforeNavigate cancels every navigation. Afterwards FillForm copies
' profile data into whichever passenger or payment page is loaded, and Import runs a page script
' once a confirmation page appears.
Imports System.Windows.Forms
Imports Travcom.Common
Imports Travcom.Interface

Public Class Addin
    Implements Travcom.Interface.IAddin
    Implements IDisposable

    ''' <summary>
    ''' Cache filled on first read of the Suppliers property and kept for the life of the object.
    ''' </summary>
    Private m_Suppliers As SupplierInfo
    ''' <summary>
    ''' Set only by Active. Login reads its URL both to build the query and as the post target, so
    ''' Active must run before the Login button is clicked.
    ''' </summary>
    Private m_Supplier As SupplierInfo.Supplier
    Private m_InvoiceID As Integer
    Private m_eTripID As Integer
    Private m_UserID As Integer
    Private m_Connection As Travcom.ConnectionInfo
    Private m_OutputType As OutputTypes
    ''' <summary>
    ''' Handle of the host's WebBrowser. FillForm, Import and Login resolve it with
    ''' Control.FromHandle and cast the result to WebBrowser, so it must be assigned before any of
    ''' them run.
    ''' </summary>
    Private m_BrowserHandle As IntPtr
    ''' <summary>
    ''' Navigation gate that starts True, so every navigation is cancelled. Login clears it just
    ''' before posting, and no code sets it back, so all later navigations go through.
    ''' </summary>
    Private blnNeedsLogin As Boolean = True

    Public Event ImportError As Travcom.Interface.IAddin.ImportErrorEventHandler Implements Travcom.Interface.IAddin.ImportError
    Public Event ProfileRequest As Travcom.Interface.IAddin.ProfileRequestEventHandler Implements Travcom.Interface.IAddin.ProfileRequest
    Public Event LoginRequest As Travcom.Interface.IAddin.LoginRequestEventHandler Implements Travcom.Interface.IAddin.LoginRequest
    Public Event ImportComplete As Travcom.Interface.IAddin.ImportCompleteEventHandler Implements Travcom.Interface.IAddin.ImportComplete
    Public Event ImportCancelled As Travcom.Interface.IAddin.ImportCancelledEventHandler Implements Travcom.Interface.IAddin.ImportCancelled

    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Public Sub Dispose() Implements IDisposable.Dispose, Travcom.Interface.IAddin.Dispose
        ' One method serves both IDisposable and the add-in interface, so a Dispose call from the
        ' host takes the same path as a Using block.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    Public Sub Finalize()
        MyBase.Finalize()
        Dispose(False)
    End Sub

    Public ReadOnly Property Suppliers As SupplierInfo Implements Travcom.Interface.IAddin.Suppliers
        Get
            Dim c As IDictionaryEnumerator

            ' Built only once. Each entry of the "suppliers" config section becomes a supplier
            ' keyed by its key, with its value stored as text. If the section is missing or empty,
            ' one default entry with an empty value is added, so the returned collection always
            ' has at least one supplier.
            If IsNothing(m_Suppliers) Then
                m_Suppliers = New SupplierInfo
                Dim tBookingEngines As IDictionary = AssemblySettings.GetConfig("suppliers")
                If Not IsNothing(tBookingEngines) Then
                    c = tBookingEngines.GetEnumerator
                    While c.MoveNext
                        With CType(c.Current, DictionaryEntry)
                            m_Suppliers.Add(.Key.ToString, .Value.ToString)
                        End With
                    End While
                End If
                If m_Suppliers.Count = 0 Then m_Suppliers.Add("EZGuider", "")
            End If

            Return m_Suppliers
        End Get
    End Property

    Public Property InvoiceID() As Integer Implements Travcom.Interface.IAddin.InvoiceID
        Get
            Return m_InvoiceID
        End Get
        Set(ByVal Value As Integer)
            m_InvoiceID = Value
        End Set
    End Property

    Public Property eTripID() As Integer Implements Travcom.Interface.IAddin.eTripID
        Get
            Return m_eTripID
        End Get
        Set(ByVal value As Integer)
            m_eTripID = value
        End Set
    End Property

    Public Property UserID() As Integer Implements Travcom.Interface.IAddin.UserID
        Get
            Return m_UserID
        End Get
        Set(ByVal Value As Integer)
            m_UserID = Value
        End Set
    End Property

    Public Property Connection() As Travcom.ConnectionInfo Implements Travcom.Interface.IAddin.Connection
        Get
            Return m_Connection
        End Get
        Set(ByVal Value As Travcom.ConnectionInfo)
            m_Connection = Value
        End Set
    End Property

    Public Property OutputType() As Travcom.Interface.OutputTypes Implements Travcom.Interface.IAddin.OutputType
        Get
            Return m_OutputType
        End Get
        Set(ByVal Value As Travcom.Interface.OutputTypes)
            m_OutputType = Value
        End Set
    End Property

    Public WriteOnly Property BrowserHandle() As IntPtr Implements Travcom.Interface.IAddin.BrowserHandle
        Set(ByVal Value As IntPtr)
            m_BrowserHandle = Value
        End Set
    End Property

    ''' <summary>
    ''' Always True, so the host is always asked to show the browser.
    ''' </summary>
    Public ReadOnly Property ShowBrowser() As Boolean Implements Travcom.Interface.IAddin.ShowBrowser
        Get
            Return True
        End Get
    End Property

    Public Sub Browser_BeforeNavigate(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserNavigatingEventArgs) Implements Travcom.Interface.IAddin.Browser_BeforeNavigate
        ' Cancels the navigation outright while login is still pending, whatever the target URL.
        If blnNeedsLogin Then e.Cancel = True
    End Sub

    Public Sub BrowserDocument_Completed(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Implements Travcom.Interface.IAddin.BrowserDocument_Completed

    End Sub

    Public Sub AddSupplier(ByVal URL As String) Implements Travcom.Interface.IAddin.AddSupplier

    End Sub

    ''' <summary>
    ''' Looks up fixed child controls by name in the host's panel, so the panel must contain
    ''' LoginLabel1-4, LoginTextBox1-4 and LoginButton1-3. Each call adds another handler to each
    ''' button, so calling it twice makes each click run its handler twice. Always returns True.
    ''' </summary>
    Public Function CreateLogin(ByVal ctrl As System.Windows.Forms.Control) As Boolean Implements Travcom.Interface.IAddin.CreateLogin
        ctrl.Controls("LoginLabel1").Text = "Login ID"
        ctrl.Controls("LoginLabel2").Text = "Passowrd"
        ' Only the first two fields are used. Login reads the login ID and password back from
        ' LoginTextBox1 and LoginTextBox2.
        ctrl.Controls("LoginLabel3").Visible = False
        ctrl.Controls("LoginLabel4").Visible = False

        ctrl.Controls("LoginTextBox1").Text = ""
        ctrl.Controls("LoginTextBox2").Text = ""
        ctrl.Controls("LoginTextBox3").Visible = False
        ctrl.Controls("LoginTextBox4").Visible = False

        ctrl.Controls("LoginButton1").Text = "Save"
        AddHandler ctrl.Controls("LoginButton1").Click, AddressOf SaveLogin
        ctrl.Controls("LoginButton2").Text = "Login"
        AddHandler ctrl.Controls("LoginButton2").Click, AddressOf Login
        ctrl.Controls("LoginButton3").Text = "Import"
        AddHandler ctrl.Controls("LoginButton3").Click, AddressOf Import
        Return True
    End Function

    Public Sub FillForm(ByVal Profile As Travcom.Common.Profile) Implements Travcom.Interface.IAddin.FillForm
        ' Works out which supplier page is loaded by which element exists: the lead-passenger
        ' field means the passenger page, the card-holder field means the payment page. If neither
        ' is found, nothing is changed.
        Dim Doc As HtmlDocument = DirectCast(Control.FromHandle(m_BrowserHandle), WebBrowser).Document
        Dim paxCount As Integer = 0

        If Not ExtFunctions.IsBlank(Doc.All("ctl00_uiRightColumnContentPlaceHolder_uxPassengerDetailsControl_uxLeadFirstName")) Then
            If Profile.Passengers.Count = 0 Then
                MsgBox("A passenger must be selected")
                Exit Sub
            ElseIf Profile.Passengers.Count > 1 Then
                Dim input As String = ""
                Dim promptText As String = ""
                Dim index As Integer = 0
                For Each passenger As PassengerInfo In Profile.Passengers
                    promptText &= index.ToString & " = " & passenger.Name
                    If index < Profile.Passengers.Count - 1 Then
                        promptText &= vbCr
                        index += 1
                    End If
                Next
                While input = ""
                    input = ExtFunctions.ConvertBlank(InputBox(promptText, "Select Primary Passenger", "0"), 0).ToString
                    If IsNumeric(input) AndAlso (CInt(input) >= 0 And CInt(input) <= index) Then
                        Profile.Passengers(CInt(input)).Primary = True
                    Else
                        MsgBox("Invalid Input")
                        input = ""
                    End If
                End While
            Else
                Profile.Passengers(0).Primary = True
            End If
            ' The primary passenger fills the lead fields. Each other passenger fills the next pax
            ' row, whose element id is built from paxCount through ExtFunctions.Zlead with width
            ' 2. paxCount only advances when that row exists on the page.
            For Each Passenger As PassengerInfo In Profile.Passengers
                If Passenger.Primary Then

                    setDropdownItem(Doc.All("ctl00_uiRightColumnContentPlaceHolder_uxPassengerDetailsControl_uxLeadTitle"), Passenger.Prefix.Replace(".", ""), "value")
                    ' The name is split on whitespace: the first token is the first name and the
                    ' second the last name. A one-word name makes index 1 out of range and throws.
                    Doc.All("ctl00_uiRightColumnContentPlaceHolder_uxPassengerDetailsControl_uxLeadFirstName").InnerText = Passenger.Name.Split()(0)
                    Doc.All("ctl00_uiRightColumnContentPlaceHolder_uxPassengerDetailsControl_uxLeadLastName").InnerText = Passenger.Name.Split()(1)
                    ' The birthdate comes from a prompt per passenger, not from the profile.
                    Doc.All("ctl00_uiRightColumnContentPlaceHolder_uxPassengerDetailsControl_uxLeadDob_uxDateInput").InnerText = getBirthdate(Passenger.Name)

                    ' An EMAIL entry sets the email field, and a later EMAIL entry overwrites an
                    ' earlier one. Any other type fills the phone field only while it is still
                    ' empty, so the first such phone wins.
                    For Each tPhone As PhoneInfo In Profile.Phones
                        If tPhone.Type = "EMAIL" Then
                            Doc.All("ctl00_uiRightColumnContentPlaceHolder_uxPassengerDetailsControl_uxLeadEmail").InnerText = tPhone.Number
                        ElseIf Doc.All("ctl00_uiRightColumnContentPlaceHolder_uxPassengerDetailsControl_uxLeadPhone").InnerText = "" Then
                            Doc.All("ctl00_uiRightColumnContentPlaceHolder_uxPassengerDetailsControl_uxLeadPhone").InnerText = tPhone.Number
                        End If
                    Next

                    Doc.All("ctl00_uiRightColumnContentPlaceHolder_uxPassengerDetailsControl_uxLeadAdd1").InnerText = Profile.Address.Street
                    Doc.All("ctl00_uiRightColumnContentPlaceHolder_uxPassengerDetailsControl_uxLeadAdd2").InnerText = ""
                    Doc.All("ctl00_uiRightColumnContentPlaceHolder_uxPassengerDetailsControl_uxLeadCity").InnerText = Profile.Address.City

                    setDropdownItem(Doc.All("ctl00_uiRightColumnContentPlaceHolder_uxPassengerDetailsControl_uxLeadStateList"), Profile.Address.State, "value")
                    Doc.All("ctl00_uiRightColumnContentPlaceHolder_uxPassengerDetailsControl_uxLeadZip").InnerText = Profile.Address.PostalCode

                Else
                    If Not IsNothing(Doc.All("ctl00_uiRightColumnContentPlaceHolder_uxPassengerDetailsControl_uiPaxList_ctl" & ExtFunctions.Zlead(paxCount.ToString, 2) & "_uxPaxFirstName")) Then

                        setDropdownItem(Doc.All("ctl00_uiRightColumnContentPlaceHolder_uxPassengerDetailsControl_uiPaxList_ctl" & ExtFunctions.Zlead(paxCount.ToString, 2) & "_uxPaxTitle"), Passenger.Prefix.Replace(".", ""), "value")
                        Doc.All("ctl00_uiRightColumnContentPlaceHolder_uxPassengerDetailsControl_uiPaxList_ctl" & ExtFunctions.Zlead(paxCount.ToString, 2) & "_uxPaxFirstName").InnerText = Passenger.Name.Split()(0)
                        Doc.All("ctl00_uiRightColumnContentPlaceHolder_uxPassengerDetailsControl_uiPaxList_ctl" & ExtFunctions.Zlead(paxCount.ToString, 2) & "_uxPaxLastName").InnerText = Passenger.Name.Split()(1)
                        Doc.All("ctl00_uiRightColumnContentPlaceHolder_uxPassengerDetailsControl_uiPaxList_ctl" & ExtFunctions.Zlead(paxCount.ToString, 2) & "_uxPaxDob_uxDateInput").InnerText = getBirthdate(Passenger.Name)
                        paxCount += 1
                    End If
                End If
            Next

        ElseIf Not ExtFunctions.IsBlank(Doc.All("ctl00_uiRightColumnContentPlaceHolder_uxPaymentControl_uxCardHolderName")) Then
            ' Payment page: card fields come from the profile, the card type goes through
            ' setCardCompany, and the expiry month and year are matched against option values.
            Doc.All("ctl00_uiRightColumnContentPlaceHolder_uxPaymentControl_uxCardHolderName").InnerText = Profile.CreditCard.CardHolder
            Doc.All("ctl00_uiRightColumnContentPlaceHolder_uxPaymentControl_uxCardNumber").InnerText = Profile.CreditCard.Number
            setCardCompany(Doc.All("ctl00_uiRightColumnContentPlaceHolder_uxPaymentControl_uxCardTypelist"), Profile.CreditCard.Company)
            setDropdownItem(Doc.All("ctl00_uiRightColumnContentPlaceHolder_uxPaymentControl_uxCardExpMonth"), Profile.CreditCard.ExpireMonth, "value")
            setDropdownItem(Doc.All("ctl00_uiRightColumnContentPlaceHolder_uxPaymentControl_uxCardExpYear"), Profile.CreditCard.ExpireYear, "value")
            ' The security code is typed in by the user each time. It is never taken from the
            ' profile.
            Doc.All("ctl00_uiRightColumnContentPlaceHolder_uxPaymentControl_uxCardSecurityCode").InnerText = getSecurityCode()
        End If
    End Sub


    Public Sub Import() Implements Travcom.Interface.IAddin.Import
        Dim Doc As HtmlDocument = DirectCast(Control.FromHandle(m_BrowserHandle), WebBrowser).Document
        ' Runs the page's GetLiveConnectXML script only on a page whose body contains that text.
        ' On any other page the call does nothing.
        If Doc.Body.OuterHtml.Contains("Booking Confirmation") Then
            Doc.InvokeScript("GetLiveConnectXML")
        End If
    End Sub

    Private Sub SaveLogin(ByVal sender As Object, ByVal e As EventArgs)

    End Sub

    ''' <summary>
    ''' Gathers the profile, builds one query holding the login, per-passenger records, phones, card
    ''' and billing address, then posts it to the supplier URL. The post is the first navigation the
    ''' gate lets through.
    ''' </summary>
    Private Sub Login(ByVal sender As Object, ByVal e As EventArgs)
        Dim Profile As New Profile
        Dim Browser As WebBrowser = DirectCast(Control.FromHandle(m_BrowserHandle), WebBrowser)
        Dim Container As Control = DirectCast(sender, Windows.Forms.Button).Parent
        Dim strURL As New UrlBuilder(m_Supplier.URL)

        Dim ipassCount As Integer = 0

        ' The host fills the Profile object through its event handler. The passenger check below
        ' relies on that handler having already run by the time RaiseEvent returns.
        RaiseEvent ProfileRequest(Profile, Nothing)

        If Profile.Passengers.Count = 0 Then
            MsgBox("At least one passenger must be selected.")
            Exit Sub
        End If

        Dim oData As New Travcom.Common.Data(Connection)
        ' Login ID and password come from the panel fields set up by CreateLogin. The remaining
        ' account keys are sent with fixed or empty values.
        strURL.Query("LoginID") = Container.Controls("LoginTextBox1").Text
        strURL.Query("PassWord") = Container.Controls("LoginTextBox2").Text
        strURL.Query("AccountNo") = "1"
        strURL.Query("AgencyCode") = "1"
        strURL.Query("Referrer") = "TRAMS"
        strURL.Query("SerialNo") = "1"
        strURL.Query("ProfileNo") = Profile.ProfileNumber
        strURL.Query("InterfaceID") = "1"
        strURL.Query("RescardNo") = eTripID.ToString
        strURL.Query("Group") = ""
        strURL.Query("Region") = ""
        strURL.Query("StartDate") = ""
        strURL.Query("EndDate") = ""
        strURL.Query("ConfirmationNo") = ""
        strURL.Query("PromoID") = ""
        strURL.Query("VendorCode") = ""
        strURL.Query("paxCount") = Profile.Passengers.Count.ToString

        ' Each passenger becomes one pipe-delimited record of 23 fields, each ending in "|". Every
        ' branch appends exactly one "|" whether it has data or not, which keeps the field
        ' positions aligned when no database row exists.
        For Each passenger As PassengerInfo In Profile.Passengers

            Dim sql As String = "SELECT * FROM PassengerDetails WHERE ProfileID=" & passenger.ProfileID
            Dim userinfo As String = ""
            ipassCount += 1
            Dim dr As IDataReader = oData.CreateDataReader(sql, CommandType.Text, Nothing)
            ' Only the first PassengerDetails row is used. When there is none, every
            ' database-derived field is left empty.
            Dim hasRows As Boolean = dr.Read()

            userinfo &= passenger.LastName & "/" & passenger.FirstName & "|"
            If hasRows Then userinfo &= getAge(dr("BirthDate")) & "|" Else userinfo &= "|"
            userinfo &= getGender(passenger.ProfileID, passenger.Prefix) & "|"
            userinfo &= passenger.Prefix & "|"
            userinfo &= Profile.Phones("EMAIL").Number & "|" ' this is to keep the email consistent
            If hasRows Then userinfo &= dr("RelationShip").ToString & "|" Else userinfo &= "|"
            userinfo &= ExtFunctions.ConvertBlank(passenger.Passport.Number, "").ToString & "|"

            If ExtFunctions.IsBlank(passenger.Passport.ExpireDate) Then
                userinfo &= "|"
            Else
                ' Expiry text is split on "/". The first part goes through Zlead with width 2,
                ' followed by "01" and then the second part, so "12/2027" becomes "12012027".
                userinfo &= ExtFunctions.Zlead(passenger.Passport.ExpireDate.Split("/"c)(0), 2) & "01" & passenger.Passport.ExpireDate.Split("/"c)(1) & "|"
            End If

            userinfo &= Profile.Address.Country & "|"
            ' The stored birthdate is written as MMddyyyy, so 5 January 1970 becomes "01051970". A
            ' blank value gives an empty field.
            If hasRows Then userinfo &= IIf(Functions.IsBlank(dr("BirthDate")), "", Format(CType(dr("BirthDate"), Date), "MMddyyyy")).ToString & "|" Else userinfo &= "|"
            If hasRows Then userinfo &= getFlightClass(dr("FlightClass")) & "|" Else userinfo &= "|"
            If hasRows Then userinfo &= getWindowSeat(dr("FlightSeat")) & "|" Else userinfo &= "|"
            If hasRows Then userinfo &= getMealType(dr("FlightMeal")) & "|" Else userinfo &= "|"
            ' Free-text fields are cut to 30 characters by ExtFunctions.Left.
            If hasRows Then userinfo &= ExtFunctions.Left(dr("FlightMeal").ToString, 30) & "|" Else userinfo &= "|"
            If hasRows Then userinfo &= getCarType(dr("CarType")) & "|" Else userinfo &= "|"
            If hasRows Then userinfo &= ExtFunctions.Left(dr("CarType").ToString, 30) & "|" Else userinfo &= "|"
            userinfo &= "|"
            userinfo &= "|"
            userinfo &= "|"
            userinfo &= "|"
            If hasRows Then userinfo &= ExtFunctions.Left(dr("HotelNotes").ToString, 30) & "|" Else userinfo &= "|"
            userinfo &= "0|"
            If hasRows Then userinfo &= getSmokingPref(dr("Smoking")) & "|" Else userinfo &= "|"
            ' Keys run passenger1, passenger2 and so on, counted from 1, to match the paxCount
            ' value sent above.
            strURL.Query("passenger" & ipassCount) = userinfo

            ' A loyalty card is matched by the passenger's ProfileID. Its fields are joined with
            ' "|", with "n/a" stripped from the expiry. A passenger without a card gets an empty
            ' passengerFF entry so the numbering stays complete.
            If Profile.LoyaltyCards.Contains(passenger.ProfileID) Then
                Dim card As LoyaltyCardInfo = Profile.LoyaltyCards(Profile.LoyaltyCards.IndexOf(passenger.ProfileID))
                strURL.Query("passengerFF" & ipassCount) = card.Carrier & "|" & card.Description & "|" & card.Number & "|" & card.Expires.Replace("n/a", "") & "|" & card.CardHolder
            Else
                strURL.Query("passengerFF" & ipassCount) = ""
            End If

            dr.Close()
            dr = Nothing

        Next

        ' A FAX entry sets FaxNumber, and the last one wins. EMAIL is skipped because each
        ' passenger record already carries it. The first phone of any other type sets PhoneNumber,
        ' with PhoneDesc set to the first letter of its type, so "HOME" gives "H".
        For Each Phone As PhoneInfo In Profile.Phones
            Select Case Phone.Type
                Case "FAX"
                    strURL.Query("FaxNumber") = Phone.Number
                Case "EMAIL"
                Case Else
                    If Not strURL.Query.ContainsKey("PhoneNumber") Then
                        strURL.Query("PhoneNumber") = Phone.Number
                        strURL.Query("PhoneDesc") = ExtFunctions.Left(Phone.Type, 1)
                    End If
            End Select
        Next

        strURL.Query("CreditCardType") = Profile.CreditCard.Company
        strURL.Query("CreditCardNum") = Profile.CreditCard.Number
        strURL.Query("ExpireDate") = Profile.CreditCard.ExpireMonth & ExtFunctions.Right(Profile.CreditCard.ExpireYear, 2)
        strURL.Query("CardHolder") = Profile.CreditCard.CardHolder

        strURL.Query("BillingAddress") = Profile.Address.Street
        strURL.Query("BillingAddress2") = ""
        strURL.Query("BillingAptSuite") = ""
        strURL.Query("BillingCity") = Profile.Address.City
        strURL.Query("BillingState") = Profile.Address.State
        strURL.Query("BillingZip") = Profile.Address.PostalCode
        strURL.Query("BillingCountry") = Profile.Address.Country

        ' Must be cleared before Navigate so that Browser_BeforeNavigate lets this post through.
        ' Clearing it afterwards would get the post itself cancelled.
        blnNeedsLogin = False

        ' The header ends in a blank line. Passing post data to Navigate sends the request as a
        ' POST with this body.
        Dim headerValue As String = "Content-Type: application/x-www-form-urlencoded" & vbCrLf & vbCrLf
        ' Drops the first character of the query text and encodes the rest as ASCII for the body.
        Dim postData As Byte() = Text.Encoding.ASCII.GetBytes(strURL.Query.ToString.Remove(0, 1))
        Browser.Navigate(m_Supplier.URL, "", postData, headerValue)
        oData = Nothing

    End Sub

    ''' <summary>
    ''' Overload with the Click handler signature, so LoginButton3 can run the public Import.
    ''' </summary>
    Private Sub Import(ByVal sender As Object, ByVal e As EventArgs)
        Import()
    End Sub

    ''' <summary>
    ''' Records the supplier chosen by the host. Its URL is used by the next Login.
    ''' </summary>
    Public Sub Active(ByVal supplier As Travcom.Interface.SupplierInfo.Supplier) Implements Travcom.Interface.IAddin.Active
        m_Supplier = supplier
    End Sub

    Public Sub InActive() Implements Travcom.Interface.IAddin.InActive

    End Sub

    Private Sub setDropdownItem(ByVal dropdown As HtmlElement, ByVal value As String, Optional ByVal attributeName As String = "value")
        ' Marks the first OPTION whose attribute matches the value, ignoring case, as selected.
        ' Other options are not touched, and when nothing matches the dropdown is left as it was.
        For Each element As HtmlElement In dropdown.GetElementsByTagName("OPTION")
            If element.GetAttribute(attributeName).ToLower = value.ToLower Then
                element.SetAttribute("selected", "selected")
                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    ''' Repeats the prompt until IsDate accepts the entry. Cancel returns an empty string, so it
    ''' asks again. The result is returned in the current culture's short date format.
    ''' </summary>
    Private Function getBirthdate(ByVal name As String) As String
        Dim input As String = ""
        While input = ""
            input = InputBox("Please enter birthdate for:" & vbCrLf & name & vbCrLf & "(ex. 01/01/1970)", "Enter Birthdate")
            If IsDate(input) Then
            Else
                input = ""
                MsgBox("Invalid Input")
            End If
        End While
        Return CDate(input).ToShortDateString
    End Function

    ''' <summary>
    ''' Maps the profile's two-letter card codes to the dropdown's option values. Any other code
    ''' gives an empty string, which is then matched against the option values like any other.
    ''' </summary>
    Private Sub setCardCompany(ByVal dropdown As HtmlElement, ByVal company As String)
        Dim c As String = ""
        Select Case company
            Case "AX"
                c = "AMEX"
            Case "VI"
                c = "VISA"
            Case "CA"
                c = "MCRD"
            Case "DC"
                c = "DSCC"

        End Select
        setDropdownItem(dropdown, c, "value")
    End Sub

    ''' <summary>
    ''' Repeats until the entry is numeric. An empty or cancelled entry prompts again.
    ''' </summary>
    Private Function getSecurityCode() As String
        Dim input As String = ""
        While input = ""
            input = InputBox("Please enter the credit card security code" & vbCrLf, "Enter Security Code")
            If IsNumeric(input) Then

            Else
                input = ""
                MsgBox("Invalid Input")
            End If
        End While
        Return input
    End Function


    Private Function getAge(ByVal birthDate As Object) As String
        ' A blank birthdate gives an empty age field. Otherwise the age is computed by
        ' ExtFunctions.GetAge.
        If Functions.IsBlank(birthDate) Then
            Return ""
        Else
            Return ExtFunctions.GetAge(CDate(birthDate), #1/1/1700#).ToString
        End If
    End Function

    ''' <summary>
    ''' Takes the gender from the client's marketing code in the 'gender' category and accepts
    ''' MALE/M or FEMALE/F. When that gives nothing usable, it falls back to the name prefix, and
    ''' when the prefix is unknown it returns an empty string.
    ''' </summary>
    Private Function getGender(ByVal profileID As Long, ByVal prefix As String) As String
        Dim oData As New Data(Connection)
        Dim sSQL As String


        sSQL = "SELECT IsNull(Description, '') FROM ClientCodes AS cc " & _
               " JOIN MarketingCodes AS mc " & _
               "   ON cc.CodeID = mc.CodeID " & _
               "  AND mc.Category = 'gender' " & _
               "WHERE cc.ProfileID='" & profileID.ToString & "'"

        Dim gender As String = oData.ExecuteScalar(sSQL).ToString

        If gender = "MALE" Or gender = "M" Then
            Return "M"
        ElseIf gender = "FEMALE" Or gender = "F" Then
            Return "F"
        ElseIf prefix.ToUpper = "MR." Or prefix.ToUpper = "MSTR." Then
            Return "M"
        ElseIf prefix.ToUpper = "MRS." Or prefix.ToUpper = "MS." Or prefix.ToUpper = "MISS" Then
            Return "F"
        Else : Return ""
        End If
    End Function

    ''' <summary>
    ''' A blank value becomes 0. Codes 1 and 3 are swapped, and every other value passes through
    ''' unchanged, so 2 stays 2.
    ''' </summary>
    Private Function getFlightClass(ByVal flightClass As Object) As String
        flightClass = Functions.ConvertBlank(flightClass, 0)
        If flightClass.ToString = "1" Then
            Return "3"
        ElseIf flightClass.ToString = "3" Then
            Return "1"
        Else
            Return flightClass.ToString
        End If
    End Function

    ''' <summary>
    ''' A blank value becomes 0. Codes 1 and 2 are swapped, and all other values pass through
    ''' unchanged.
    ''' </summary>
    Private Function getWindowSeat(ByVal windowSeat As Object) As String
        windowSeat = Functions.ConvertBlank(windowSeat, 0)
        If windowSeat.ToString = "1" Then
            Return "2"
        ElseIf windowSeat.ToString = "2" Then
            Return "1"
        Else
            Return windowSeat.ToString
        End If
    End Function

    ''' <summary>
    ''' Translates the stored meal code into the supplier's code, so 10 becomes 1 and 1 becomes 5.
    ''' Unlisted codes, including 3, 8 and a blank value, give "0".
    ''' </summary>
    Private Function getMealType(ByVal mealType As Object) As String
        mealType = Functions.ConvertBlank(mealType, 0)
        Select Case mealType.ToString
            Case "1" : Return "5"
            Case "2" : Return "8"
            Case "4" : Return "6"
            Case "5" : Return "4"
            Case "6" : Return "2"
            Case "7" : Return "3"
            Case "9" : Return "7"
            Case "10" : Return "1"
            Case Else : Return "0"
        End Select
    End Function


    ''' <summary>
    ''' Translates the stored car code, so 5 becomes 11 and 7 becomes 13. Blank or unlisted codes
    ''' give "0".
    ''' </summary>
    Private Function getCarType(ByVal carType As Object) As String
        carType = Functions.ConvertBlank(carType, 0)
        Select Case carType.ToString()
            Case "1" : Return "2"
            Case "2" : Return "3"
            Case "3" : Return "4"
            Case "4" : Return "5"
            Case "5" : Return "11"
            Case "6" : Return "7"
            Case "7" : Return "13"
            Case Else : Return "0"
        End Select
    End Function

    ''' <summary>
    ''' Shifts the stored value up by one, so a blank value (0) gives "1" and 1 gives "2".
    ''' </summary>
    Private Function getSmokingPref(ByVal smokingPref As Object) As String
        smokingPref = Functions.ConvertBlank(smokingPref, 0)
        Return (CInt(smokingPref) + 1).ToString

    End Function

End Class
