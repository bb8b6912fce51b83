#Region " Imports "

' Used for the XML and XSLT documents
Imports System.Xml

' Used for the travel agent information and search results
Imports Travcom
Imports Travcom.Common

' Used for the browser and login controls
Imports System.Windows.Forms

#End Region 'Imports


''' <summary>
''' Lets the host application import bookings from one supplier. CreateLogin fills a host-supplied
''' login panel and attaches SaveLogin and Import to its buttons. SaveLogin keeps the credentials in
''' My.Settings and in the database. Import has the host's browser (found through m_BrowserHandle)
''' load the supplier's booking page, cuts the &lt;RESCARD&gt; block out of the page HTML, and walks
''' it node by node. Leaf element text is gathered in a Hashtable and written out as reservation,
''' detail, passenger and segment rows at fixed tags, with the outcome reported through
''' ImportComplete or ImportError. The host must set Connection, UserID, eTripID and BrowserHandle
''' before a button is clicked.
''' </summary>
Public Class Addin
    Implements Travcom.Interface.IAddin, System.IDisposable

    ''' <summary>
    ''' Built on the first read of Suppliers and returned again on later reads.
    ''' </summary>
    Private m_Suppliers As Travcom.Interface.SupplierInfo
    ''' <summary>
    ''' Supplier most recently passed in by the host through Active.
    ''' </summary>
    Private m_Supplier As Travcom.Interface.SupplierInfo.Supplier

    Private m_InvoiceID As Integer
    Private m_eTripID As Integer
    Private m_UserID As Integer
    ''' <summary>
    ''' Shared by CreateLogin, SaveLogin and Import: the settings load and save and the Data object
    ''' in Import all use it, so the host must set it first.
    ''' </summary>
    Private m_Connection As ConnectionInfo
    Private m_OutputType As Travcom.Interface.OutputTypes
    ''' <summary>
    ''' Turned back into the host's WebBrowser with Control.FromHandle in GetBooking and Import, so
    ''' it must refer to that browser before Import runs.
    ''' </summary>
    Private m_BrowserHandle As System.IntPtr

#Region " IDisposable Support "
    ''' <summary>
    ''' Dispose(Boolean) sets this on every call; the guarded block holds no code, so the flag only
    ''' records that disposal has run.
    ''' </summary>
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ''' <summary>
    ''' Routes finalization through Dispose(False), so both cleanup paths go through the same
    ''' method, with False marking the finalizer call.
    ''' </summary>
    Public Sub Finalize()
        MyBase.Finalize()
        Me.Dispose(False)
    End Sub

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            ' NOTE : Free shared unmanaged resources here

        End If
        Me.disposedValue = True
    End Sub
    ' NOTE : Free unshared unmanaged resources here, leaving Dispose(Boolean) to be modified only as described above. 
    Public Sub Dispose() Implements System.IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(Boolean) above.
        Dispose(True)
        ' Remove this class from the Finalization queue and prevent finalization code for this object from executing a second time. 
        GC.SuppressFinalize(Me)

    End Sub

    ''' <summary>
    ''' The host's Dispose call ends in the same Dispose(True) and GC.SuppressFinalize path as
    ''' IDisposable.Dispose.
    ''' </summary>
    Private Sub IAddin_Dispose() Implements Travcom.Interface.IAddin.Dispose
        Dispose()
    End Sub
#End Region


#Region "IAddin"
    ''' <summary>
    ''' Created lazily with one supplier entry and an empty second argument; every later read
    ''' returns that same instance.
    ''' </summary>
    ReadOnly Property Suppliers() As Travcom.Interface.SupplierInfo Implements Travcom.Interface.IAddin.Suppliers
        Get
            If IsNothing(m_Suppliers) Then
                m_Suppliers = New Travcom.Interface.SupplierInfo
                m_Suppliers.Add("TorsaLix", "")
            End If
            Return m_Suppliers
        End Get
    End Property

    Public Event ProfileRequest As Travcom.Interface.IAddin.ProfileRequestEventHandler Implements Travcom.Interface.IAddin.ProfileRequest

    Public Event LoginRequest As Travcom.Interface.IAddin.LoginRequestEventHandler Implements Travcom.Interface.IAddin.LoginRequest

    Public Property eTripID() As Integer Implements Travcom.Interface.IAddin.eTripID
        Set(ByVal Value As Integer)
            m_eTripID = Value
        End Set
        Get
            Return m_eTripID
        End Get
    End Property
    Public Property InvoiceID() As Integer Implements Travcom.Interface.IAddin.InvoiceID
        Set(ByVal Value As Integer)
            m_InvoiceID = Value
        End Set
        Get
            Return m_InvoiceID
        End Get
    End Property

    Public Property UserID() As Integer Implements Travcom.Interface.IAddin.UserID
        Set(ByVal Value As Integer)
            m_UserID = Value
        End Set
        Get
            Return m_UserID
        End Get
    End Property

    Public Property Connection() As ConnectionInfo Implements Travcom.Interface.IAddin.Connection
        Set(ByVal Value As ConnectionInfo)
            m_Connection = Value
        End Set
        Get
            Return m_Connection
        End Get
    End Property


    Public Property OutputType() As Travcom.Interface.OutputTypes Implements Travcom.Interface.IAddin.OutputType
        Set(ByVal Value As Travcom.Interface.OutputTypes)
            m_OutputType = Value
        End Set
        Get
            Return m_OutputType
        End Get
    End Property

    ''' <summary>
    ''' Only stored here; GetBooking and Import read the field to find the browser they drive.
    ''' </summary>
    Public WriteOnly Property BrowserHandle() As System.IntPtr Implements Travcom.Interface.IAddin.BrowserHandle
        Set(ByVal Value As IntPtr)
            m_BrowserHandle = Value
        End Set
    End Property
    ''' <summary>
    ''' Always True, so the host shows its browser, which GetBooking then navigates to the booking
    ''' page.
    ''' </summary>
    ReadOnly Property ShowBrowser() As Boolean Implements Travcom.Interface.IAddin.ShowBrowser
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Does nothing; GetBooking waits for page loads by polling ReadyState instead of handling
    ''' browser events.
    ''' </summary>
    Public Sub Browser_BeforeNavigate(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserNavigatingEventArgs) Implements Travcom.Interface.IAddin.Browser_BeforeNavigate

    End Sub
    Public Sub BrowserDocument_Completed(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Implements Travcom.Interface.IAddin.BrowserDocument_Completed

    End Sub
    Public Sub AddSupplier(ByVal URL As String) Implements Travcom.Interface.IAddin.AddSupplier

    End Sub
#End Region

#Region "ILogin"
    ''' <summary>
    ''' Loads the saved settings for this UserID before they are copied into the text boxes, so the
    ''' panel shows stored values. Controls are looked up by key in the ControlCollection, where key
    ''' matching ignores case. A name the panel lacks yields Nothing, and the following member
    ''' access throws. Returns True whenever it completes.
    ''' </summary>
    Public Function CreateLogin(ByVal ctrl As System.Windows.Forms.Control) As Boolean Implements Travcom.Interface.IAddin.CreateLogin
        ' add your custom UI here  
        Travcom.Common.ExtFunctions.DBLoad(My.Settings, Me.m_Connection, UserID)
        ctrl.Controls("LoginLabel1").Text = "Account"
        ctrl.Controls("LoginLabel2").Text = "Username"
        ctrl.Controls("LoginLabel3").Text = "Password"
        ' The cast assumes the third text box is a TextBox; its characters are masked with
        ' asterisks.
        CType(ctrl.Controls("LoginTextbox3"), TextBox).PasswordChar = "*"c
        ctrl.Controls("LoginLabel4").Text = "Confirmation No."
        ctrl.Controls("LoginButton1").Text = "Save"
        ' AddHandler runs on each call, so calling CreateLogin twice on the same panel makes one
        ' click run SaveLogin twice; the same holds for Import below.
        AddHandler ctrl.Controls("LoginButton1").Click, AddressOf SaveLogin
        ctrl.Controls("LoginButton2").Visible = False
        ctrl.Controls("LoginButton3").Text = "Import"
        AddHandler ctrl.Controls("LoginButton3").Click, AddressOf Import

        ctrl.Controls("LoginTextBox1").Text = My.Settings.Account
        ctrl.Controls("LoginTextBox2").Text = My.Settings.Username
        ' The settings hold the password encrypted; it is decrypted for display and re-encrypted
        ' by SaveLogin, keeping the round trip symmetric.
        ctrl.Controls("LoginTextBox3").Text = Travcom.Common.ExtFunctions.Decrypt(My.Settings.Password)
        Return True
    End Function
    ''' <summary>
    ''' Click handler for the Save button. The sender's Parent is the login panel holding the text
    ''' boxes. Account and username are upper-cased before storing, so they reload upper-cased. The
    ''' confirmation number in the fourth box is not saved. DBSave then writes the settings for this
    ''' UserID.
    ''' </summary>
    Public Sub SaveLogin(ByVal sender As Object, ByVal e As System.EventArgs)
        With DirectCast(sender, Control)
            ' save the values to the settings and the db
            My.Settings.Account = .Parent.Controls("LoginTextBox1").Text.ToUpper
            My.Settings.Username = .Parent.Controls("LoginTextBox2").Text.ToUpper
            My.Settings.Password = Travcom.Common.ExtFunctions.Encrypt(.Parent.Controls("LoginTextBox3").Text)
            Travcom.Common.ExtFunctions.DBSave(My.Settings, Me.m_Connection, UserID)
        End With
    End Sub
#End Region

#Region "TorsaLix"
    ' used to make a booking access on the supplier's page and get a 
    ' HTML page of the booking (typicaly by clicking Get Booking)

    Private Sub GetBooking(ByVal parentCtrl As System.Windows.Forms.Control)
        ' Control.FromHandle resolves the stored handle to the host's browser control, which must
        ' be a WebBrowser.
        Dim Browser As WebBrowser
        Browser = Control.FromHandle(m_BrowserHandle)
        ' TorsaLix Usage
        Dim Account As String
        Dim Username As String
        Dim Password As String
        Dim confirmationNo As String
        ' Reads the text boxes directly rather than the settings, so unsaved edits are used, and
        ' the values are not upper-cased as they are in SaveLogin.
        Account = parentCtrl.Controls("LoginTextbox1").Text
        Username = parentCtrl.Controls("LoginTextbox2").Text
        Password = parentCtrl.Controls("LoginTextbox3").Text
        confirmationNo = parentCtrl.Controls("LoginTextbox4").Text
        ' Each value goes through Uri.EscapeDataString, so characters such as & or spaces cannot
        ' split the query string; for example a password "a&b" is sent as "a%26b".
        Dim strURL As String = "https://www.torsalix.ca/ccisys/getpostbookinfonew.asp?" & _
               "username=" & Uri.EscapeDataString(Username) & "&password=" & Uri.EscapeDataString(Password) & "&acct=" & Uri.EscapeDataString(Account) & "&ConfirmationNo=" & Uri.EscapeDataString(confirmationNo)

        ' Navigate returns at once. DoEvents lets the browser start loading before ReadyState is
        ' polled.
        Browser.Navigate(strURL)
        Application.DoEvents()

        ' Pumps the message queue until the page reports Complete, so Import reads a fully loaded
        ' document; the loop has no timeout.
        While Browser.ReadyState <> WebBrowserReadyState.Complete
            Application.DoEvents()
        End While


        ' A case-sensitive "error" anywhere in the body HTML is taken as a failed login. The
        ' method returns the same way in both cases, so the caller never learns of the failure and
        ' Import repeats the check on the same HTML.
        If InStr(Browser.Document.Body.OuterHtml, "error") > 0 Then
            ' Raise an error message
            MsgBox("Wrong login Info or Confirmation number")

            Return
        End If
        Return

    End Sub

    ''' <summary>
    ''' Click handler for the Import button; the sender's Parent is the login panel that GetBooking
    ''' reads.
    ''' </summary>
    Public Sub Import(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim HTML As String = ""
        Dim sSQL As String = ""
        Dim strErr As String = ""

        ' If GetBooking or the document read throws, ImportError is raised and HTML stays empty.
        ' The empty string then fails the "Please click on Import Reservation" check below, so the
        ' user also sees the 'Get Booking' message box.
        Try
            ' Get the booking page first, then read its html
            GetBooking(CType(sender, Control).Parent) ' Get Booking first 
            Dim doc As HtmlDocument = CType(Control.FromHandle(m_BrowserHandle), WebBrowser).Document
            HTML = doc.Body.OuterHtml
        Catch ex As System.Exception
            ' If fails to retrieve the html, then it captures the exception and send it out
            RaiseEvent ImportError(New Travcom.ErrorEventArgs(ex))

        End Try

        ' InStr returns a 1-based position, or 0 when the text is absent.
        If InStr(HTML, "error") > 0 Then
            ' Raise an error message
            MsgBox("Wrong login Info or Confirmation number")

            Return
        End If

        ' Evaluates the variables
        Dim PosEnd As Integer = 1
        Dim PosStart As Integer = 1

        ' Saves the first result window
        If InStr(HTML, "Please click on Import Reservation") = 0 Then
            MsgBox("You should click 'Get Booking' button")
            Return
        End If
        ' If no <RESCARD> is found, the value stays "0". LoadXml rejects "0" as root-level data,
        ' so the inner Catch raises ImportError while strErr is still empty.
        Dim sBookingXml As String = "0"
        ' The search starts at position PosStart + 1, which is 2 here.
        PosStart = InStr(PosStart + 1, HTML, "<RESCARD>", CompareMethod.Binary)
        If PosStart <> 0 Then
            PosEnd = InStr(PosStart + 1, HTML, "</RESCARD>", CompareMethod.Binary)
            ' Adding 10, the length of "</RESCARD>", to the distance between the two 1-based
            ' positions spans from the opening tag to the end of the closing tag. For example,
            ' start 100 and end 500 give length 410, covering positions 100 to 509.
            sBookingXml = Travcom.Common.ExtFunctions.Mid(HTML, PosStart, (PosEnd - PosStart + 10))
        End If

        Try
            Dim xmldoc As New XmlDocument
            Dim xmlreader As XmlNodeReader
            Dim Name As String
            Dim nodeType As String
            Dim Value As String
            Dim compteurPAx As Integer = 0
            Dim compteurSp As Integer = 0
            Dim compteurAll As Integer = 0
            Dim dic As New Hashtable
            Dim VendorNumber As String = ""
            Dim VendorAddress As String = ""
            Dim VendorPhone As String = ""
            Dim ReservationID As String = ""
            ' All queries and inserts below go through this one Data object on the host's
            ' connection. It is created before the inner Try, so a failure here reaches the outer
            ' Catch.
            Dim dbinvoice As New Travcom.Common.Data(Me.m_Connection)
            Try
                ' MoveToContent stops on the root element and Read steps one node further. The
                ' loop's own Read then advances again, so the node right after the root is never
                ' tested by the branches below.
                xmldoc.LoadXml(sBookingXml)
                xmlreader = New XmlNodeReader(xmldoc)
                xmlreader.MoveToContent()
                xmlreader.Read()
                While xmlreader.Read
                    Name = xmlreader.Name
                    nodeType = xmlreader.NodeType.ToString
                    ' The three counters only count RESERVATION, PASSENGER and SERVICEPROVIDER
                    ' starts.
                    If Name = "RESERVATION" And nodeType = "Element" Then
                        compteurAll += 1
                    ElseIf Name = "PASSENGERLIST" And nodeType = "Element" Then
                        strErr = "Error with PASSENGERLIST section"
                        ' The vendor is matched on the first four characters of VENDORCODE as a
                        ' LIKE prefix among profiles of type 2. For example, "ABCD123" gives LIKE
                        ' 'ABCD%'. Only the first row returned is used.
                        sSQL = "SELECT ProfileNumber, " & _
                        "(a.Address + ', '+ a.City + ', '+ a.State + ', '+ a.PostalCode + ', '+ a.Country) Address, " & _
                        "       PhoneNumber1 " & _
                        " FROM Profiles p " & _
                        " LEFT JOIN Addresses a    ON a.ProfileID = p.ProfileID " & _
                        "WHERE p.ProfileType = 2  " & _
                        " AND p.InterfaceCode LIKE '" & ExtFunctions.Mid(dic("VENDORCODE").ToString, 1, 4) & "%'"

                        Dim rsDestination As IDataReader = dbinvoice.CreateDataReader(sSQL, CommandType.Text, Nothing)
                        If rsDestination.Read Then
                            VendorNumber = rsDestination("ProfileNumber").ToString
                            ' Apostrophes become backquotes because these values are later
                            ' concatenated into quoted SQL literals.
                            VendorAddress = rsDestination("Address").ToString.Replace("'", "`")
                            VendorPhone = rsDestination("PhoneNumber1").ToString.Replace("'", "`")
                            rsDestination.Close()
                        Else
                            rsDestination.Close()
                            ' With no matching vendor, the thrown message names the code, and the
                            ' inner Catch passes it on through ImportError.
                            strErr = "Vendor code [" & ExtFunctions.Mid(dic("VENDORCODE").ToString, 1, 4) & "] does not exist"
                            Throw New Exception(strErr)
                        End If
                        Dim ReservationDate As String = ""
                        Dim PublishedFare As String = "0"
                        Dim FromDate As String = ""
                        Dim ToDate As String = ""
                        Dim Status As String = "1"
                        ' Status is "0" only for the exact text "BOOKING CONFIRMED"; any other
                        ' value leaves "1".
                        If dic("STATUS").ToString = "BOOKING CONFIRMED" Then
                            Status = "0"
                        End If

                        ' The date string is split into two-character groups joined with slashes.
                        ReservationDate = ExtFunctions.Mid(dic("RESDATE").ToString, 1, 2) & "/" & _
                                        ExtFunctions.Mid(dic("RESDATE").ToString, 3, 2) & "/" & _
                                        ExtFunctions.Mid(dic("RESDATE").ToString, 5, 0)

                        FromDate = ExtFunctions.Mid(dic("STARTDATE").ToString, 1, 2) & "/" & _
                                        ExtFunctions.Mid(dic("STARTDATE").ToString, 3, 2) & "/" & _
                                        ExtFunctions.Mid(dic("STARTDATE").ToString, 5, 0)
                        ToDate = ExtFunctions.Mid(dic("ENDDATE").ToString, 1, 2) & "/" & _
                                        ExtFunctions.Mid(dic("ENDDATE").ToString, 3, 2) & "/" & _
                                        ExtFunctions.Mid(dic("ENDDATE").ToString, 5, 0)
                        ' Amounts come in hundredths: TOTALBASE "12345" becomes 123.45. The
                        ' invariant culture keeps "." as the decimal separator in the SQL whatever
                        ' the machine locale. A non-numeric value leaves "0" in place.
                        If IsNumeric(dic("TOTALBASE")) Then
                            PublishedFare = (CType(dic("TOTALBASE"), Double) / 100).ToString(Globalization.CultureInfo.InvariantCulture)
                        End If

                        ' The same fare fills four fare columns. Val reads leading digits only, so
                        ' "12x" counts as 12, and tax, commission and GST are also divided by 100.
                        ' The currency is fixed, and the trailing SELECT @@IDENTITY returns the
                        ' new reservation key.
                        sSQL = "INSERT INTO Reservations " & _
                            "(VendorNumber, VendorAddress, VendorPhone, VendorName, reservationDate, " & _
                            "      TicketNumber, RecordLocator, Remarks, PublishedFare, SellingFare, ReferenceFare, " & _
                            "      Lowfare, Tax1, CommissionAmount, VATonCommission, Tax3, FromDate, ToDate, NumberOfDays, " & _
                            "      NumberOfPassengers, Status, eTripID, Ranking, SubmitTo, ProductCode, FareType, " & _
                            "      CurrencyCode, VatCode) " & _
                            " VALUES ('" & VendorNumber & "', '" & VendorAddress & "', '" & VendorPhone & "', '" & dic("VENDORNAME").ToString & "', '" & ReservationDate & "', '" & dic("CONFIRMATIONNUMBER").ToString & "', '" & dic("RECORDLOCATOR").ToString & "', " & _
                            "'" & dic("INVOICEREMARKS").ToString & "', " & PublishedFare & ", " & PublishedFare & ", " & PublishedFare & ", " & PublishedFare & ", " & (Val(dic("TOTALTAX")) / 100).ToString(Globalization.CultureInfo.InvariantCulture) & ", " & _
                            (Val(dic("TOTALCOMMISSION")) / 100).ToString(Globalization.CultureInfo.InvariantCulture) & ", " & (Val(dic("COMMGST")) / 100).ToString(Globalization.CultureInfo.InvariantCulture) & ", " & (Val(dic("CLIENTGST")) / 100).ToString(Globalization.CultureInfo.InvariantCulture) & ", '" & FromDate & "', '" & ToDate & "', '" & dic("DURATION").ToString & "', '" & dic("NOOFPAX").ToString & "', " & _
                            "'" & Status & "', '" & eTripID & "', '0', '1', '1', '0', " & _
                            "'CAD', 'XG'); SELECT @@IDENTITY AS 'Identity'"
                        ' ReservationID persists across loop passes, so later passenger and
                        ' provider flushes attach to the most recent reservation. Flushes that
                        ' come before any PASSENGERLIST use "".
                        ReservationID = dbinvoice.ExecuteScalar(sSQL).ToString
                        Dim TravelType As String = ""
                        ' Only RESTYPE "7" sets a travel type ("14"); any other value stores an
                        ' empty one.
                        If dic("RESTYPE").ToString = "7" Then
                            TravelType = "14"
                        End If
                        strErr = "Error with RESTYPE section"
                        sSQL = "INSERT INTO ReservationDetails (ReservationID, VendorNumber, VendorAddress, VendorPhone, " & _
                                "      VendorName, TravelType, FromDateTime, ToDateTime, NumberOfItems, eTripID, Ranking, " & _
                                "      Smoking, Description, VendorCode, FromCityCode, FromCityName, ToCityCode, ToCityName, " & _
                                "      Remarks, PrivateRemarks, ShipName, ShipDeck, Category, CabinNumber, DiningPreference) " & _
                                " VALUES ('" & ReservationID & "', '" & VendorNumber & "', '" & VendorAddress & "', '" & VendorPhone & "', '" & dic("VENDORNAME").ToString & "', " & _
                                "'" & TravelType & "', '" & FromDate & "', '" & ToDate & "', '" & dic("NOOFUNITS").ToString & "', '" & eTripID & "', '0', '0', " & _
                                "'', '', '', '', '', '', '', '', '', '', '', '', ''); SELECT @@IDENTITY AS 'Identity'"

                        dbinvoice.Execute(sSQL, CommandType.Text, Nothing)
                        ' Clears the reservation fields so the passenger fields that follow start
                        ' from an empty dictionary.
                        dic.Clear()

                    ElseIf Name = "PASSENGER" And nodeType = "Element" Then
                        compteurPAx += 1

                    ElseIf Name = "PASSENGER" And nodeType = "EndElement" Then
                        ' add reservation pax here
                        strErr = "Error with PASSENGER section"
                        Dim eTripPassengerID As String = ""
                        ' find and add the eTripPax
                        If IsNumeric(eTripID) Then
                            sSQL = "SELECT eTripPassengerID FROM eTripPassengers " & _
                                    "WHERE PassengerName LIKE '" & dic("FIRSTNAME").ToString & " " & dic("LASTNAME").ToString & "'" & _
                                    "   AND eTripID IN (" & eTripID & ")"
                            Dim rsPax As IDataReader = dbinvoice.CreateDataReader(sSQL, CommandType.Text, Nothing)

                            If rsPax.Read Then
                                eTripPassengerID = rsPax("eTripPassengerID").ToString
                                rsPax.Close()
                            Else
                                rsPax.Close()
                                sSQL = "INSERT INTO eTripPassengers (PassengerName, eTripID, PassengerType, ProfileID) VALUES " & _
                                     "('" & dic("FIRSTNAME").ToString & " " & dic("LASTNAME").ToString & "', '" & eTripID & "'" & _
                                     ", '" & dic("PASSENGERTYPE").ToString & "', '0');SELECT @@IDENTITY AS 'Identity';"
                                eTripPassengerID = dbinvoice.ExecuteScalar(sSQL).ToString

                            End If

                        End If
                        ' add eTripPaxInvoices
                        sSQL = "INSERT INTO ReservationPassengers (ReservationID, BookingPassengerID) VALUES " & _
                                "('" & ReservationID & "', '" & eTripPassengerID & "');"
                        dbinvoice.Execute(sSQL, CommandType.Text, Nothing)
                        dic.Clear()

                    ElseIf Name = "SERVICEPROVIDERLIST" And nodeType = "Element" Then

                    ElseIf Name = "SERVICEPROVIDER" And nodeType = "Element" Then
                        compteurSp += 1

                    ElseIf (Name = "SERVICEPROVIDER" And nodeType = "EndElement" And dic.Count > 0) Or _
                        (Name = "SPPASSENGERLIST" And nodeType = "Element") Then
                        strErr = "Error with SERVICEPROVIDER section"
                        Dim FromDate As String = ExtFunctions.Mid(dic("STARTDATE").ToString, 1, 2) & "/" & _
                                    ExtFunctions.Mid(dic("STARTDATE").ToString, 3, 2) & "/" & _
                                    ExtFunctions.Mid(dic("STARTDATE").ToString, 5, 0)
                        Dim ToDate As String = ExtFunctions.Mid(dic("ENDDATE").ToString, 1, 2) & "/" & _
                                    ExtFunctions.Mid(dic("ENDDATE").ToString, 3, 2) & "/" & _
                                    ExtFunctions.Mid(dic("ENDDATE").ToString, 5, 0)

                        ' Times are appended only when present: STARTTIME "0930" adds " 09:30:00".
                        If Trim(dic("STARTTIME").ToString) <> "" Then
                            FromDate += " " & ExtFunctions.Mid(dic("STARTTIME").ToString, 1, 2) & ":" & _
                                        ExtFunctions.Mid(dic("STARTTIME").ToString, 3, 2) & ":00"
                        End If

                        If Trim(dic("ENDTIME").ToString) <> "" Then
                            ToDate += " " & ExtFunctions.Mid(dic("ENDTIME").ToString, 1, 2) & ":" & _
                                          ExtFunctions.Mid(dic("ENDTIME").ToString, 3, 2) & ":00"
                        End If

                        ' Defaults of "0" keep the unquoted numeric slots in the INSERT statements
                        ' from being empty when a value is missing or not numeric.
                        Dim BaseFare As String = "0"
                        Dim Taxes As String = "0"
                        Dim Commission As String = "0"
                        Dim ProviderPhone As String = ""
                        VendorAddress = dic("ADDRLINE1").ToString & " " & dic("ADDRLINE2").ToString & " " & dic("ADDRCITY").ToString & ", " & dic("ADDRSTATE").ToString & " " & dic("ADDRZIP").ToString & " " & dic("ADDRCOUNTRY").ToString
                        ProviderPhone = dic("ADDRPHONE").ToString

                        If IsNumeric(dic("SPBASE")) Then
                            BaseFare = (CType(dic("SPBASE"), Double) / 100).ToString(Globalization.CultureInfo.InvariantCulture)
                        End If
                        If IsNumeric(dic("TAX")) Then
                            Taxes = (CType(dic("TAX"), Double) / 100).ToString(Globalization.CultureInfo.InvariantCulture)
                        End If
                        If IsNumeric(dic("COMMISSION")) Then
                            Commission = (CType(dic("COMMISSION"), Double) / 100).ToString(Globalization.CultureInfo.InvariantCulture)
                        End If
                        ' PROVIDERTYPE "1" writes a detail of travel type 12 with its base fare.
                        ' "0" writes type 10 with the reservation's vendor number and city codes,
                        ' plus a linked segment row. Any other value writes type 14.
                        If dic("PROVIDERTYPE").ToString = "1" Then
                            sSQL = "INSERT INTO ReservationDetails (ReservationID, BaseFare, VendorAddress, VendorPhone, " & _
                                    "      VendorName, TravelType, FromDateTime, ToDateTime, Taxes, CommissionAmount, VendorFax, " & _
                                    "      eTripID, Ranking, Smoking, Description, VendorCode, FromCityCode, FromCityName, " & _
                                    "      ToCityCode, ToCityName, Remarks, PrivateRemarks, ShipName, ShipDeck, Category, " & _
                                    "      CabinNumber, DiningPreference) " & _
                                    " VALUES ('" & ReservationID & "', " & _
                                    "" & BaseFare & ", '" & VendorAddress & "', '" & ProviderPhone & "', '" & dic("SERVICEPROVIDERNAME").ToString & "', '12', " & _
                                    "'" & FromDate & "', '" & ToDate & "', " & _
                                    "" & Taxes & ", " & Commission & ", '" & dic("ADDRFAX").ToString & "', '" & eTripID & "', '0', '0', " & _
                                    "'', '', '', '', '', '', '', '', '', '', '', '', '')"
                            dbinvoice.Execute(sSQL, CommandType.Text, Nothing)

                        ElseIf dic("PROVIDERTYPE").ToString = "0" Then 'PROVIDERTYPE="AIR"
                            sSQL = "INSERT INTO ReservationDetails (ReservationID, VendorNumber, VendorAddress, VendorPhone, " & _
                                    "      VendorName, TravelType, FromDateTime, ToDateTime, Taxes, CommissionAmount, " & _
                                    "      VendorFax, FromCityCode, FromCityName, ToCityCode, ToCityName, eTripID, Ranking, " & _
                                    "      Smoking, Description, VendorCode, Remarks, PrivateRemarks, ShipName, ShipDeck, " & _
                                    "      Category, CabinNumber, DiningPreference) " & _
                                    " VALUES ('" & ReservationID & "', '" & VendorNumber & "', '" & VendorAddress & "', '" & ProviderPhone & "', '" & dic("SERVICEPROVIDERNAME").ToString & "', " & _
                                    "'10', '" & FromDate & "', '" & ToDate & "', " & Taxes & ", " & _
                                    "" & Commission & ", '" & dic("ADDRFAX").ToString & "', '" & dic("DEPARTCITYCODE").ToString & "', '" & dic("DEPARTCITYNAME").ToString & "', " & _
                                    "'" & dic("ARRIVECITYCODE").ToString & "', '" & dic("ARRIVECITYNAME").ToString & "', '" & eTripID & "', " & _
                                    "'0', '0', '', '', '', '', '', '', '', '', '');SELECT @@IDENTITY AS 'Identity';"
                            ' The new detail's identity is the foreign key for the segment row
                            ' that follows.
                            Dim ReservationDetailID As String = dbinvoice.ExecuteScalar(sSQL).ToString
                            sSQL = "INSERT INTO ReservationSegments (ReservationID, ReservationDetailID, FlightNumber, " & _
                                        "      DepartureCityCode, ArrivalCityCode, DepartureInfo, ArrivalInfo) " & _
                                        " VALUES ('" & ReservationID & "', '" & ReservationDetailID & "', " & _
                                        "'" & dic("FLIGHTNO").ToString & "', '" & dic("DEPARTCITYCODE").ToString & "', " & _
                                        "'" & dic("ARRIVECITYCODE").ToString & "', " & _
                                        "'" & FromDate & "', '" & ToDate & "')"
                            dbinvoice.Execute(sSQL, CommandType.Text, Nothing)
                            'AirLine insertion flight info
                        Else
                            sSQL = "INSERT INTO ReservationDetails (ReservationID, BaseFare, VendorAddress, VendorPhone, " & _
                                "      VendorName, TravelType, FromDateTime, ToDateTime, Taxes, CommissionAmount, VendorFax, " & _
                                "      eTripID, Ranking, Smoking, Description, VendorCode, FromCityCode, FromCityName, " & _
                                "      ToCityCode, ToCityName, Remarks, PrivateRemarks, ShipName, ShipDeck, Category, " & _
                                "      CabinNumber, DiningPreference) " & _
                                " VALUES ('" & ReservationID & "', " & _
                                "" & BaseFare & ", '" & VendorAddress & "', '" & ProviderPhone & "', '" & dic("SERVICEPROVIDERNAME").ToString & "', '14', " & _
                                "'" & FromDate & "', '" & ToDate & "', " & _
                                "" & Taxes & ", " & Commission & ", '" & dic("ADDRFAX").ToString & "', '" & eTripID & "', '0', '0', " & _
                                "'', '', '', '', '', '', '', '', '', '', '', '', '')"
                            dbinvoice.Execute(sSQL, CommandType.Text, Nothing)
                        End If
                        ' Clears the provider fields so the next provider starts empty.
                        dic.Clear()
                    ElseIf nodeType = "Element" Then
                        ' Any other element start is stored under its tag name. ReadString
                        ' collects its text, with apostrophes turned into backquotes for the SQL
                        ' literals; for example "O'Neil" is stored as "O`Neil". Hashtable.Add
                        ' throws on a duplicate key, so a tag repeated before the next flush
                        ' aborts the import.
                        xmlreader.MoveToElement()
                        Value = xmlreader.ReadString.Replace("'", "`")
                        dic.Add(Name, Value)
                        xmlreader.MoveToElement()
                    End If
                End While

                ' Raised only when the whole block has been walked without an exception.
                RaiseEvent ImportComplete(Nothing)
                Return
            Catch ex As Exception
                ' Catches error with the XML transformation and sends it out
                RaiseEvent ImportError(New Travcom.ErrorEventArgs(ex, strErr))
                Return
            End Try
        Catch ex As Exception
            ' Catches error with the XML transformation and sends it out
            RaiseEvent ImportError(New Travcom.ErrorEventArgs(ex, strErr))
            Return
        End Try

        Return

    End Sub

#End Region

    Public Event ImportComplete As Travcom.Interface.IAddin.ImportCompleteEventHandler Implements Travcom.Interface.IAddin.ImportComplete

    Public Event ImportCancelled As Travcom.Interface.IAddin.ImportCancelledEventHandler Implements Travcom.Interface.IAddin.ImportCancelled

    Public Event ImportError As Travcom.Interface.IAddin.ImportErrorEventHandler Implements Travcom.Interface.IAddin.ImportError

    ''' <summary>
    ''' The host's parameterless Import does nothing; the work is done by the button-handler
    ''' overload above.
    ''' </summary>
    Public Sub Import() Implements Travcom.Interface.IAddin.Import
        ' do nothing here
    End Sub

    Public Sub FillForm(ByVal Paxs As Travcom.Common.Profile) Implements Travcom.Interface.IAddin.FillForm
        ' do nothing here
    End Sub

    ''' <summary>
    ''' Only records the supplier the host activates; no other setup happens here.
    ''' </summary>
    Public Sub Active( _
        ByVal supplier As Travcom.Interface.SupplierInfo.Supplier) _
        Implements Travcom.Interface.IAddin.Active

        m_Supplier = supplier

    End Sub

    Public Sub InActive() Implements Travcom.Interface.IAddin.Inactive

    End Sub

End Class
