Imports Travcom.Interface
Imports Travcom.Common
Imports Travcom.Common.Forms

Public Class Addin
    Implements IAddin, IDisposable

    ''' <summary>
    ''' Created on first read of the Suppliers property and then reused, so every later read returns
    ''' the same single-entry list.
    ''' </summary>
    Private m_Suppliers As SupplierInfo
    Private m_Supplier As SupplierInfo.Supplier
    Private m_InvoiceID As Integer
    Private m_eTripID As Integer
    Private m_UserID As Integer 'CM User
    Private m_Connection As Travcom.ConnectionInfo
    Private m_OutputType As OutputTypes
    ''' <summary>
    ''' Window handle of the host's WebBrowser. Login turns it back into the control with
    ''' Control.FromHandle, so the host must set BrowserHandle before the Import button is clicked.
    ''' </summary>
    Private m_BrowserHandle As IntPtr

    Public Event ImportComplete As IAddin.ImportCompleteEventHandler Implements IAddin.ImportComplete
    Public Event ImportCancelled() Implements IAddin.ImportCancelled
    Public Event ImportError(ByVal e As Travcom.ErrorEventArgs) Implements IAddin.ImportError
    Public Event ProfileRequest(ByRef Profile As Travcom.Common.Profile, ByVal e As System.EventArgs) Implements IAddin.ProfileRequest
    Public Event LoginRequest(ByVal c As Control) Implements IAddin.LoginRequest

    Private disposedValue As Boolean = False        ' To detect redundant calls
    ''' <summary>
    ''' Makes sure the /Trams page is imported at most once per login. Login resets it to False, and
    ''' Browser_BeforeNavigate sets it to True before calling Import, so later navigation or
    ''' completion events for the same page do nothing.
    ''' </summary>
    Private m_Imported As Boolean = False

    ''' <summary>
    ''' Progress window shared across methods. Login opens a "Please Wait..." instance that
    ''' Browser_BeforeNavigate closes and clears. Import then opens its own "Importing" instance and
    ''' closes it in its Finally block.
    ''' </summary>
    Private pb As Progress

#Region " IDisposable Support "
    Public Sub New()
    End Sub

    Protected Overloads Overrides Sub Finalize()
        MyBase.Finalize()
        Dispose(False)
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Overloads Sub Dispose() Implements IAddin.Dispose, IDisposable.Dispose
        ' Do not change this code.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ' IDisposable
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        ' No resources are held, so Dispose only records that it has run; repeated calls leave the
        ' flag True and change nothing else.
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub
#End Region

    Public ReadOnly Property Suppliers() As SupplierInfo Implements IAddin.Suppliers
        Get
            ' Builds the list on the first read, with one supplier named "PriteVel" and an empty
            ' second argument.
            If IsNothing(m_Suppliers) Then
                m_Suppliers = New SupplierInfo
                m_Suppliers.Add("PriteVel", "")
            End If

            Return m_Suppliers
        End Get
    End Property

    Public Property eTripID() As Integer Implements IAddin.eTripID
        Get
            Return m_eTripID
        End Get
        Set(ByVal value As Integer)
            m_eTripID = value
        End Set
    End Property

    Public Property InvoiceID() As Integer Implements IAddin.InvoiceID
        Get
            Return m_InvoiceID
        End Get
        Set(ByVal value As Integer)
            m_InvoiceID = value
        End Set
    End Property

    Public Property UserID() As Integer Implements IAddin.UserID
        Get
            Return m_UserID
        End Get
        Set(ByVal value As Integer)
            m_UserID = value
        End Set
    End Property

    Public Property Connection() As Travcom.ConnectionInfo Implements IAddin.Connection
        Get
            Return m_Connection
        End Get
        Set(ByVal value As Travcom.ConnectionInfo)
            m_Connection = value
        End Set
    End Property

    Public Property OutputType() As Travcom.Interface.OutputTypes Implements IAddin.OutputType
        Get
            Return m_OutputType
        End Get
        Set(ByVal value As Travcom.Interface.OutputTypes)
            m_OutputType = value
        End Set
    End Property

    Public WriteOnly Property BrowserHandle() As IntPtr Implements IAddin.BrowserHandle
        Set(ByVal value As IntPtr)
            m_BrowserHandle = value
        End Set
    End Property

    ''' <summary>
    ''' Always True, because the login flow drives a visible browser that the host has to show.
    ''' </summary>
    Public ReadOnly Property ShowBrowser() As Boolean Implements IAddin.ShowBrowser
        Get
            Return True
        End Get
    End Property

    Public Sub Browser_BeforeNavigate(ByVal sender As System.Object, ByVal e As System.Windows.Forms.WebBrowserNavigatingEventArgs) Implements IAddin.Browser_BeforeNavigate
        ' Import runs only when the browser has a document, its path is exactly "/Trams", and
        ' nothing has been imported since the last Login. Any other page, such as the login form
        ' itself, passes through untouched.
        If DirectCast(sender, Windows.Forms.WebBrowser).Document IsNot Nothing AndAlso DirectCast(sender, Windows.Forms.WebBrowser).Url.AbsolutePath = "/Trams" And m_Imported = False Then
            'Next page
            m_Imported = True
            ' Closes the wait window opened by Login before Import shows its own progress window.
            pb.Close()
            pb = Nothing
            Import(DirectCast(sender, Windows.Forms.WebBrowser).Document)
        End If
    End Sub

    ''' <summary>
    ''' Passes Nothing for the event arguments; Browser_BeforeNavigate reads only the sender, so the
    ''' same checks and the same one-time guard apply whichever event arrives first.
    ''' </summary>
    Public Sub BrowserDocument_Completed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Implements IAddin.BrowserDocument_Completed
        ' Mono's WebBrowser has no Document while Navigating: the /Trams page is imported once it is complete.
        Browser_BeforeNavigate(sender, Nothing)

    End Sub

    Public Sub AddSupplier(ByVal URL As String) Implements IAddin.AddSupplier

    End Sub

    ''' <summary>
    ''' Prepares the host's generic login panel, which has four labels, four text boxes and three
    ''' buttons, for this supplier. It loads saved settings, relabels three of the fields, hides the
    ''' fourth field and the help button, and wires Save to SaveLogin and Import to Login.
    ''' </summary>
    Public Function CreateLogin(ByVal ctrl As System.Windows.Forms.Control) As Boolean Implements IAddin.CreateLogin
        ' Settings are loaded from the database for the current UserID first, so the username and
        ' password shown below belong to that user.
        ExtFunctions.DBLoad(My.Settings, m_Connection, UserID)
        ctrl.Controls("LoginLabel1").Text = "Username"
        ctrl.Controls("LoginLabel2").Text = "Password"
        ctrl.Controls("LoginLabel3").Text = "Confirmation No."
        ' Masks the password box; the same box is read back by SaveLogin and Login.
        DirectCast(ctrl.Controls("LoginTextbox2"), Windows.Forms.TextBox).PasswordChar = "*"c

        'disable confirm control
        ctrl.Controls("LoginLabel4").Visible = False
        ' Setup Save button
        ctrl.Controls("LoginButton1").Text = "Save"
        ' SaveLogin finds the text boxes through this button's Parent, so the button and boxes
        ' must stay in the same container.
        AddHandler ctrl.Controls("LoginButton1").Click, AddressOf SaveLogin
        ' hide help 
        ctrl.Controls("LoginButton2").Visible = False
        ' Setup Import button 
        ctrl.Controls("LoginButton3").Text = "Import"
        ' Clicking Import starts the browser login, which ends in the /Trams import through the
        ' navigation handlers.
        AddHandler ctrl.Controls("LoginButton3").Click, AddressOf Login
        ctrl.Controls("LoginTextBox1").Text = My.Settings.Username
        ' The password is stored encrypted in settings and decrypted only for display; SaveLogin
        ' encrypts it again before saving.
        ctrl.Controls("LoginTextBox2").Text = ExtFunctions.Decrypt(My.Settings.Password)
        ctrl.Controls("LoginTextBox3").Text = ""
        ' The confirmation number is never saved and starts empty on each call.
        ctrl.Controls("LoginTextBox4").Visible = False
        Return True
    End Function

    ''' <summary>
    ''' Saves the username and encrypted password for the current UserID. The confirmation number is
    ''' not stored.
    ''' </summary>
    Public Sub SaveLogin(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim ctrl As System.Windows.Forms.Control
        ' The sender is the Save button wired in CreateLogin.
        ctrl = sender
        My.Settings.Username = ctrl.Parent.Controls("LoginTextBox1").Text
        My.Settings.Password = ExtFunctions.Encrypt(ctrl.Parent.Controls("LoginTextBox2").Text)
        ' Persists the updated My.Settings to the database under the same UserID that CreateLogin
        ' used to load them.
        ExtFunctions.DBSave(My.Settings, m_Connection, UserID)
    End Sub

    ''' <summary>
    ''' Opens the supplier's request page in the host browser, fills in its login form, and submits
    ''' it. The import itself happens later, when the browser reaches /Trams.
    ''' </summary>
    Private Sub Login(ByVal sender As Object, ByVal e As EventArgs)
        Dim pCtrl As Windows.Forms.Control
        Dim ie As Windows.Forms.WebBrowser
        Dim url As String
        Dim userid As String
        Dim password As String
        Dim confno As String

        ' Address of the supplier request page that contains the login form.
        url = "https://booking-uat.example/testpages/Trams/tramsrequest.aspx"
        ' Reset imported flag
        m_Imported = False

        ' Retrieve Browser Object from Handle
        ie = Windows.Forms.Control.FromHandle(m_BrowserHandle)
        ' Get Data from Controls
        pCtrl = CType(sender, Windows.Forms.Control).Parent
        ' Values come straight from the text boxes, so what the user typed is used even if it was
        ' never saved.
        userid = pCtrl.Controls("LoginTextbox1").Text
        password = pCtrl.Controls("LoginTextbox2").Text
        confno = pCtrl.Controls("LoginTextbox3").Text

        ' Navigate to URL
        ie.Navigate(url)

        ' The wait window stays open until Browser_BeforeNavigate closes it on reaching /Trams.
        pb = New Progress("Please Wait...")
        pb.Continuous = True
        pb.Show(False)

        ' Pumps window messages until the page is fully loaded, because the form elements filled
        ' in below exist only after the document is complete.
        Windows.Forms.Application.DoEvents()
        Do While ie.ReadyState <> Windows.Forms.WebBrowserReadyState.Complete
            Windows.Forms.Application.DoEvents()
        Loop

        ' set value of controls
        ie.Document.All("LoginID").InnerText = userid
        ' The element names LoginID, Password and ConfirmationNo must match the page's inputs. If
        ' a name is missing, Document.All returns Nothing and the assignment throws.
        ie.Document.All("Password").InnerText = password
        ie.Document.All("ConfirmationNo").InnerText = confno
        ' Submits the first form on the page. The navigation that follows is what triggers the
        ' import.
        ie.Document.Forms(0).InvokeMember("Submit")

    End Sub

    ''' <summary>
    ''' Reads the booking XML embedded in the /Trams page and writes it to the database in one
    ''' streaming pass. Simple elements are collected by name into a hashtable. When a section
    ''' boundary is reached, the collected values are turned into rows: a reservation and its detail
    ''' at PASSENGERLIST, a passenger link at each PASSENGER end, and a detail row per service
    ''' provider. The table is then cleared for the next section.
    ''' </summary>
    Public Sub Import(ByVal fDoc As Windows.Forms.HtmlDocument)
        Dim cmd As String
        Dim xmlData As String = ""
        Dim reservationDate As String
        Dim transactionStartDate As String
        Dim transactionEndDate As String
        Dim reservationStatus As String
        Dim reservationID As String
        Dim travelType As String
        Dim reservationDetailID As String
        Dim currentLocation As String = ""
        Dim publishedFare As String

        ' InStr is case-sensitive here, so any lowercase "error" anywhere in the page body is
        ' treated as a failed login and nothing is imported.
        If InStr(fDoc.Body.OuterHtml, "error") > 0 Then
            MsgBox("Wrong login Info or Confirmation number")
            Exit Sub
        End If

        ' Answering No raises ImportCancelled and writes nothing.
        If MsgBox("Import into ClientMajic?", MsgBoxStyle.YesNo, "Import") = MsgBoxResult.No Then
            RaiseEvent ImportCancelled()
            Exit Sub
        End If


        ' The outer handler catches failures that happen before the inner Try starts, such as
        ' creating the data object or the progress window, and reports them the same way.
        Try
            Dim xmlDoc As New Xml.XmlDocument
            Dim reader As Xml.XmlNodeReader
            Dim nodeName As String
            Dim nodeType As String
            Dim readValue As String
            Dim recData As IDataReader
            Dim resCounter As Integer = 0
            Dim pasCounter As Integer = 0
            Dim spCounter As Integer = 0
            ' Holds element name to text for the current section. Hashtable.Add throws on a
            ' duplicate key, so an element name repeated before the next Clear ends the import
            ' through ImportError.
            Dim nodeData As New Hashtable
            Dim crd As Travcom.Common.Data
            Dim vdCode As String = ""
            Dim vdAddress As String = ""
            Dim vdPhone As String = ""

            Dim bpid As String = ""
            ' A single data object serves every query and insert in this import.
            crd = New Travcom.Common.Data(m_Connection)

            pb = New Progress("Importing")
            pb.Continuous = True

            Try
                ' Import Data
                xmlData = fDoc.All("uxTramsBooking").Children(0).Children(0).InnerHtml.Replace("<!--", "").Replace("-->", "").Trim
                ' With no resolver, no external DTDs or entities are fetched while the
                ' page-supplied XML is parsed.
                xmlDoc.XmlResolver = Nothing
                ' The XML sits inside an HTML comment in the first grandchild of the
                ' uxTramsBooking element. The comment markers were stripped above so that LoadXml
                ' sees bare XML.
                xmlDoc.LoadXml(xmlData)
                reader = New Xml.XmlNodeReader(xmlDoc)
                ' MoveToContent lands on the root element and the next Read steps inside it, so
                ' the loop never handles the root element itself.
                reader.MoveToContent()
                reader.Read()
                pb.Show(False)

                ' Each Read yields one node. Matching is on the name together with the NodeType
                ' text ("Element" or "EndElement"), so start and end tags of the same name take
                ' different branches.
                Do While reader.Read
                    nodeName = reader.Name
                    nodeType = reader.NodeType.ToString

                    'Import
                    If nodeName = "RESERVATION" And nodeType = "Element" Then
                        ' *** HOTEL RESERVATION ***
                        resCounter += 1

                    ElseIf nodeName = "PASSENGERLIST" And nodeType = "Element" Then
                        '*** PASSENGERLIST ***
                        currentLocation = "Error with PASSENGERLIST section"
                        ' Finds the vendor profile (ProfileType 2) whose InterfaceCode starts with
                        ' the first four characters of VENDORCODE. VENDORCODE must already be in
                        ' nodeData, so it has to appear before PASSENGERLIST in the reservation.
                        cmd = "SELECT ProfileNumber, (a.Address + ', '+ a.City + ', '+ " & _
                            "a.State + ', '+ a.PostalCode + ', '+ a.Country) Address, " & _
                            "       PhoneNumber1  FROM Profiles p " & _
                            " LEFT JOIN Addresses a    ON a.ProfileID = p.ProfileID WHERE p.ProfileType = 2   " & _
                            "AND p.InterfaceCode LIKE '" & ExtFunctions.Mid(nodeData.Item("VENDORCODE").ToString, 1, 4) & "%'"
                        recData = crd.CreateDataReader(cmd, CommandType.Text, Nothing)
                        ' Only the first matching row is used. Apostrophes in the address and
                        ' phone become backticks because the values are placed inside
                        ' single-quoted SQL literals.
                        If recData.Read Then
                            vdCode = recData.Item("ProfileNumber").ToString
                            vdAddress = recData.Item("Address").ToString.Replace("'", "`")
                            vdPhone = recData.Item("PhoneNumber1").ToString.Replace("'", "`")
                            recData.Close()
                        Else
                            recData.Close()
                            currentLocation = "Vendor code [" & ExtFunctions.Mid(nodeData.Item("VENDORCODE").ToString, 1, 4) & "] does not exist"
                            ' An unknown vendor stops the whole import. The message names the code
                            ' and reaches the host through ImportError.
                            Throw New Exception(currentLocation)
                        End If

                        ' Status "1" is the default; only the exact text "BOOKING CONFIRMED" gives
                        ' "0".
                        reservationDate = "" : publishedFare = "0" : transactionStartDate = ""
                        transactionEndDate = "" : reservationStatus = "1"
                        If nodeData.Item("STATUS").ToString = "BOOKING CONFIRMED" Then
                            reservationStatus = "0"
                        End If

                        ' Builds slash-separated dates from ExtFunctions.Mid pieces of the
                        ' RESDATE, STARTDATE and ENDDATE strings, starting at positions 1, 3 and
                        ' 5.
                        reservationDate = "" & ExtFunctions.Mid(nodeData.Item("RESDATE").ToString, 1, 2) & "/" & ExtFunctions.Mid(nodeData.Item("RESDATE").ToString, 3, 2) & "/" & ExtFunctions.Mid(nodeData.Item("RESDATE").ToString, 5, 0)
                        transactionStartDate = "" & ExtFunctions.Mid(nodeData.Item("STARTDATE").ToString, 1, 2) & "/" & ExtFunctions.Mid(nodeData.Item("STARTDATE").ToString, 3, 2) & "/" & ExtFunctions.Mid(nodeData.Item("STARTDATE").ToString, 5, 0)
                        transactionEndDate = "" & ExtFunctions.Mid(nodeData.Item("ENDDATE").ToString, 1, 2) & "/" & ExtFunctions.Mid(nodeData.Item("ENDDATE").ToString, 3, 2) & "/" & ExtFunctions.Mid(nodeData.Item("ENDDATE").ToString, 5, 0)

                        ' Amounts arrive in cents. A TOTALBASE of "12345" becomes 123.45 and is
                        ' written with invariant culture so the SQL always gets a "." separator. A
                        ' non-numeric value leaves the fare at "0".
                        If IsNumeric(nodeData.Item("TOTALBASE")) Then
                            publishedFare = (CDbl(nodeData.Item("TOTALBASE")) / 100).ToString(Globalization.CultureInfo.InvariantCulture)
                        End If

                        ' Insert Reservation
                        cmd = "INSERT INTO Reservations (VendorNumber, " & _
                            "VendorAddress, VendorPhone, VendorName, reservationDate, " & _
                            "      TicketNumber, RecordLocator, Remarks, PublishedFare, " & _
                            "SellingFare, ReferenceFare, " & _
                            "      Lowfare, Tax1, CommissionAmount, VATonCommission, Tax3, FromDate, ToDate, " & _
                            "NumberOfDays, " & _
                            "      NumberOfPassengers, Status, eTripID, Ranking, SubmitTo, ProductCode, FareType, " & _
                            "      CurrencyCode, VatCode)  VALUES ('" & vdCode & "', '" & vdAddress & "', '" & vdPhone & "', " & _
                            "'" & nodeData.Item("VENDORNAME").ToString & "', '" & reservationDate & "', " & _
                            "'" & nodeData.Item("CONFIRMATIONNUMBER").ToString & "', '" & nodeData.Item("RECORDLOCATOR").ToString & "', '" & nodeData.Item("INVOICEREMARKS").ToString & "', " & _
                            "" & publishedFare & ", " & publishedFare & ", " & publishedFare & ", " & publishedFare & "," & _
                            " " & (Val(nodeData.Item("TOTALTAX")) / 100).ToString(Globalization.CultureInfo.InvariantCulture) & ", " & (Val(nodeData.Item("TOTALCOMMISSION")) / 100).ToString(Globalization.CultureInfo.InvariantCulture) & ", " & _
                            "" & (Val(nodeData.Item("COMMGST")) / 100).ToString(Globalization.CultureInfo.InvariantCulture) & ", " & (Val(nodeData.Item("CLIENTGST")) / 100).ToString(Globalization.CultureInfo.InvariantCulture) & ", '" & transactionStartDate & "', '" & transactionEndDate & "', " & _
                            "'" & nodeData.Item("DURATION").ToString & "', " & _
                            "'" & nodeData.Item("NOOFPAX").ToString & "', '" & reservationStatus & "', '" & Me.eTripID & "', " & _
                            "'0', '1', '1', '0', 'CAD', 'XG'); SELECT @@IDENTITY AS 'Identity'"
                        ' The same fare fills Published, Selling, Reference and Lowfare. Tax and
                        ' commission figures go through Val, so non-numeric text counts as 0
                        ' before division by 100. The trailing SELECT @@IDENTITY returns the new
                        ' reservation's key, which is reused by every passenger and service
                        ' provider row until the next PASSENGERLIST.
                        reservationID = crd.ExecuteScalar(cmd).ToString

                        ' Insert ReservationDetail
                        travelType = ""
                        ' RESTYPE "7" maps to TravelType "14"; any other value leaves TravelType
                        ' empty.
                        If nodeData.Item("RESTYPE").ToString = "7" Then
                            travelType = "14"
                        End If

                        currentLocation = "Error with RESTYPE section"
                        cmd = "INSERT INTO ReservationDetails (ReservationID, " & _
                            "VendorNumber, VendorAddress, VendorPhone, " & _
                            "      VendorName, TravelType, FromDateTime, ToDateTime, NumberOfItems, eTripID, Ranking, " & _
                            "      Smoking, Description, VendorCode, FromCityCode, FromCityName, ToCityCode, ToCityName, " & _
                            "      Remarks, PrivateRemarks, ShipName, ShipDeck, Category, CabinNumber, DiningPreference) " & _
                            " VALUES ('" & reservationID & "', '" & vdCode & "', '" & vdAddress & "', '" & vdPhone & "', " & _
                            "'" & nodeData.Item("VENDORNAME").ToString & "', '" & travelType & "', '" & transactionStartDate & "', " & _
                            "'" & transactionEndDate & "', '" & nodeData.Item("NOOFUNITS").ToString & "', '" & Me.eTripID & "', '0', '0', " & _
                            "'', '', '', '', '', '', '', '', '', '', '', '', ''); SELECT @@IDENTITY AS 'Identity'"
                        ' The identity returned here is not kept; only the reservation key is
                        ' needed later.
                        crd.Execute(cmd, CommandType.Text, Nothing)
                        ' Clearing here means the passenger fields that follow start from an empty
                        ' table.
                        nodeData.Clear()


                    ElseIf nodeName = "PASSENGER" And nodeType = "Element" Then
                        ' *** PASSANGER ***
                        pasCounter += 1

                    ElseIf nodeName = "PASSENGER" And nodeType = "EndElement" Then
                        ' On a passenger's end tag, nodeData holds only that passenger's fields,
                        ' such as FIRSTNAME, LASTNAME and PASSENGERTYPE.
                        currentLocation = "Error with PASSENGER section"
                        bpid = ""
                        If IsNumeric(Me.eTripID) Then
                            ' Looks for an existing trip passenger by the name "FIRST LAST" within
                            ' this eTrip. Two passengers with the same name therefore share one
                            ' row.
                            cmd = "SELECT eTripPassengerID FROM eTripPassengers " & _
                            "WHERE PassengerName LIKE '" & nodeData.Item("FIRSTNAME").ToString & " " & _
                            nodeData.Item("LASTNAME").ToString & "'   AND eTripID IN (" & Me.eTripID & ")"
                            recData = crd.CreateDataReader(cmd, CommandType.Text, Nothing)
                            If recData.Read Then
                                bpid = recData.Item("eTripPassengerID").ToString
                                recData.Close()
                            Else
                                recData.Close()
                                ' No match adds a new trip passenger with ProfileID 0 and returns
                                ' its identity.
                                cmd = "INSERT INTO eTripPassengers (PassengerName, eTripID, " & _
                                "PassengerType, ProfileID) VALUES " & _
                                "('" & nodeData.Item("FIRSTNAME").ToString & " " & nodeData.Item("LASTNAME").ToString & _
                                "', '" & Me.eTripID & "', '" & nodeData.Item("PASSENGERTYPE").ToString & "', '0');" & _
                                "SELECT @@IDENTITY AS 'Identity';"
                                bpid = crd.ExecuteScalar(cmd).ToString
                            End If
                        End If

                        ' Links the passenger to the most recently inserted reservation.
                        cmd = "INSERT INTO ReservationPassengers (ReservationID, " & _
                        "BookingPassengerID) " & _
                        "VALUES ('" & reservationID & "', '" & bpid & "');"
                        crd.Execute(cmd, CommandType.Text, Nothing)

                        ' Clears the table so the next passenger starts empty.
                        nodeData.Clear()

                    ElseIf nodeName = "SERVICEPROVIDERLIST" And nodeType = "Element" Then
                        'Do Nothing

                    ElseIf nodeName = "SERVICEPROVIDER" And nodeType = "Element" Then
                        '*** SERVICEPROVIDER ***
                        spCounter += 1

                    ElseIf (nodeName = "SERVICEPROVIDER" And nodeType = "EndElement" And nodeData.Count > 0) Or nodeName = "SPPASSENGERLIST" And nodeType = "Element" Then
                        'find ReservationDetails

                        currentLocation = "Error with SERVICEPROVIDER section"
                        ' This branch runs at SPPASSENGERLIST or at a SERVICEPROVIDER end tag that
                        ' still has collected data. Whichever comes first writes the provider row
                        ' from the fields gathered so far, and the Count check stops an end tag
                        ' that follows an already-cleared table from writing an empty row.
                        transactionStartDate = "" & ExtFunctions.Mid(nodeData.Item("STARTDATE").ToString, 1, 2) & "/" & _
                        ExtFunctions.Mid(nodeData.Item("STARTDATE").ToString, 3, 2) & "/" & ExtFunctions.Mid(nodeData.Item("STARTDATE").ToString, 5, 0)
                        transactionEndDate = "" & ExtFunctions.Mid(nodeData.Item("ENDDATE").ToString, 1, 2) & "/" & _
                        ExtFunctions.Mid(nodeData.Item("ENDDATE").ToString, 3, 2) & "/" & ExtFunctions.Mid(nodeData.Item("ENDDATE").ToString, 5, 0)
                        ' A time is appended only when one is present. Two-character pieces are
                        ' taken from positions 1 and 3, with ":00" seconds added, so "0930" is
                        ' meant to give "09:30:00".
                        If Trim(nodeData.Item("STARTTIME").ToString) <> "" Then
                            transactionStartDate = transactionStartDate & " " & ExtFunctions.Mid(nodeData.Item("STARTTIME").ToString, 1, 2) & _
                            ":" & ExtFunctions.Mid(nodeData.Item("STARTTIME").ToString, 3, 2) & ":00"
                        End If
                        If Trim(nodeData.Item("ENDTIME").ToString) <> "" Then
                            transactionEndDate = transactionEndDate & " " & ExtFunctions.Mid(nodeData.Item("ENDTIME").ToString, 1, 2) & _
                            ":" & ExtFunctions.Mid(nodeData.Item("ENDTIME").ToString, 3, 2) & ":00"
                        End If

                        ' Defaults used when the provider amounts are missing or not numeric.
                        Dim bf As String = "0"
                        Dim tx As String = "0"
                        Dim cm As String = "0"
                        Dim phone As String = ""

                        ' The address is a single space-separated line; missing parts leave extra
                        ' spaces rather than failing.
                        vdAddress = nodeData.Item("ADDRLINE1").ToString & " " & _
                        nodeData.Item("ADDRLINE2").ToString & " " & _
                        nodeData.Item("ADDRCITY").ToString & ", " & _
                        nodeData.Item("ADDRSTATE").ToString & " " & _
                        nodeData.Item("ADDRZIP").ToString & " " & _
                        nodeData.Item("ADDRCOUNTRY").ToString
                        phone = nodeData.Item("ADDRPHONE").ToString

                        ' Cents are converted as for the reservation fare, so "2550" becomes
                        ' 25.50.
                        If IsNumeric(nodeData.Item("SPBASE")) Then
                            bf = (CDbl(nodeData.Item("SPBASE")) / 100).ToString(Globalization.CultureInfo.InvariantCulture)
                        End If
                        If IsNumeric(nodeData.Item("TAX")) Then
                            tx = (CDbl(nodeData.Item("TAX")) / 100).ToString(Globalization.CultureInfo.InvariantCulture)
                        End If
                        If IsNumeric(nodeData.Item("COMMISSION")) Then
                            cm = (CDbl(nodeData.Item("COMMISSION")) / 100).ToString(Globalization.CultureInfo.InvariantCulture)
                        End If

                        ' Transfer, Hotel or Car
                        If nodeData.Item("PROVIDERTYPE").ToString = "1" Then
                            ' PROVIDERTYPE "1" is written as TravelType 12 with base fare, taxes
                            ' and commission.
                            cmd = "INSERT INTO ReservationDetails (ReservationID, " & _
                            "BaseFare, VendorAddress, VendorPhone, " & _
                            "      VendorName, TravelType, FromDateTime, ToDateTime, Taxes, CommissionAmount, VendorFax, " & _
                            "      eTripID, Ranking, Smoking, Description, VendorCode, FromCityCode, FromCityName, " & _
                            "      ToCityCode, ToCityName, Remarks, PrivateRemarks, ShipName, ShipDeck, Category, " & _
                            "      CabinNumber, DiningPreference) " & _
                            " VALUES ('" & reservationID & "', " & bf & ", '" & vdAddress & "', '" & phone & "', " & _
                            "'" & nodeData.Item("SERVICEPROVIDERNAME").ToString & "', '12', '" & transactionStartDate & "', " & _
                            "'" & transactionEndDate & "', " & tx & ", " & cm & ", '" & nodeData.Item("ADDRFAX").ToString & "', " & _
                            "'" & Me.eTripID & "', '0', '0', '', '', '', '', '', '', '', '', '', '', '', '', '')"
                            crd.Execute(cmd, CommandType.Text, Nothing)

                            ' Check for fligth
                        ElseIf nodeData.Item("PROVIDERTYPE").ToString = "0" Then
                            ' PROVIDERTYPE "0" is written as TravelType 10 with the vendor number
                            ' from the reservation's lookup and the departure and arrival cities.
                            ' Its identity is kept for the segment row below.
                            cmd = "INSERT INTO ReservationDetails (ReservationID, VendorNumber, VendorAddress, VendorPhone, " & _
                            "      VendorName, TravelType, FromDateTime, ToDateTime, Taxes, CommissionAmount, " & _
                            "      VendorFax, FromCityCode, FromCityName, ToCityCode, ToCityName, eTripID, Ranking, " & _
                            "      Smoking, Description, VendorCode, Remarks, PrivateRemarks, ShipName, ShipDeck, " & _
                            "      Category, CabinNumber, DiningPreference) " & _
                            " VALUES ('" & reservationID & "', '" & vdCode & "', '" & vdAddress & "', '" & phone & "', " & _
                            "'" & nodeData.Item("SERVICEPROVIDERNAME").ToString & "', '10', '" & transactionStartDate & "', " & _
                            "'" & transactionEndDate & "', " & tx & ", " & cm & ", '" & nodeData.Item("ADDRFAX").ToString & "', " & _
                            "'" & nodeData.Item("DEPARTCITYCODE").ToString & "', '" & nodeData.Item("DEPARTCITYNAME").ToString & "', '" & nodeData.Item("ARRIVECITYCODE").ToString & "', '" & nodeData.Item("ARRIVECITYNAME").ToString & "', " & _
                            "'" & Me.eTripID & "', '0', '0', '', '', '', '', '', '', '', '', '');SELECT @@IDENTITY AS 'Identity';"
                            reservationDetailID = crd.ExecuteScalar(cmd).ToString
                            ' A flight also gets one segment row that points at both the
                            ' reservation and the detail just inserted, reusing the same dates as
                            ' departure and arrival info.
                            cmd = "INSERT INTO ReservationSegments (ReservationID, ReservationDetailID, FlightNumber, " & _
                            "      DepartureCityCode, ArrivalCityCode, DepartureInfo, ArrivalInfo) " & _
                            " VALUES ('" & reservationID & "', '" & reservationDetailID & "', '" & nodeData.Item("FLIGHTNO").ToString & "', " & _
                            "'" & nodeData.Item("DEPARTCITYCODE").ToString & "', '" & nodeData.Item("ARRIVECITYCODE").ToString & "', '" & transactionStartDate & "', " & _
                            "'" & transactionEndDate & "')"

                            crd.Execute(cmd, CommandType.Text, Nothing)
                        Else
                            ' Any other PROVIDERTYPE, including an empty one, becomes TravelType
                            ' 14.
                            cmd = "INSERT INTO ReservationDetails (ReservationID, BaseFare, VendorAddress, VendorPhone, " & _
                            "      VendorName, TravelType, FromDateTime, ToDateTime, Taxes, CommissionAmount, VendorFax, " & _
                            "      eTripID, Ranking, Smoking, Description, VendorCode, FromCityCode, FromCityName, " & _
                            "      ToCityCode, ToCityName, Remarks, PrivateRemarks, ShipName, ShipDeck, Category, " & _
                            "      CabinNumber, DiningPreference) " & _
                            " VALUES ('" & reservationID & "', " & bf & ", '" & vdAddress & "', '" & phone & "', " & _
                            "'" & nodeData.Item("SERVICEPROVIDERNAME").ToString & "', '14', '" & transactionStartDate & "', " & _
                            "'" & transactionEndDate & "', " & tx & ", " & cm & ", '" & nodeData.Item("ADDRFAX").ToString & "', " & _
                            "'" & Me.eTripID & "', '0', '0', '', '', '', '', '', '', '', '', '', '', '', '', '')"
                            crd.Execute(cmd, CommandType.Text, Nothing)

                        End If

                        ' Clears the table so the next provider, or the SP passenger data that
                        ' follows, starts empty.
                        nodeData.Clear()

                    ElseIf nodeType = "Element" Then
                        ' Any element without its own branch is treated as a simple field. Its
                        ' text is read, apostrophes are replaced with backticks, and the value is
                        ' stored under the element's name for the next section write.
                        reader.MoveToElement()
                        readValue = reader.ReadString.Replace("'", "`")
                        nodeData.Add(nodeName, readValue)
                        reader.MoveToElement()
                    End If
                Loop
                ' Raised only after every node has been processed. Rows already written are not
                ' undone if a later step fails.
                RaiseEvent ImportComplete(Nothing)

            Catch ex As Exception
                ' currentLocation names the last section entered, such as PASSENGER or
                ' SERVICEPROVIDER, so the host can tell where the failure happened.
                RaiseEvent ImportError(New Travcom.ErrorEventArgs(ex, currentLocation))
            Finally
                ' Closes the "Importing" window whether the loop finished or failed.
                pb.Close()
            End Try

        Catch ex As Exception
            ' Reports failures from setup before the inner block, with whatever location text was
            ' set by then.
            RaiseEvent ImportError(New Travcom.ErrorEventArgs(ex, currentLocation))
        End Try
    End Sub

    ''' <summary>
    ''' The parameterless interface method does nothing; the import is started only from the browser
    ''' handlers with the /Trams document.
    ''' </summary>
    Public Sub Import() Implements IAddin.Import

    End Sub

    ''' <summary>
    ''' Profile filling is not used by this addin.
    ''' </summary>
    Public Sub FillForm(ByVal Paxs As Travcom.Common.Profile) Implements IAddin.FillForm

    End Sub

    ''' <summary>
    ''' Records the supplier selected by the host.
    ''' </summary>
    Public Sub Active(ByVal supplier As SupplierInfo.Supplier) Implements IAddin.Active
        m_Supplier = supplier
    End Sub

    Public Sub InActive() Implements IAddin.InActive

    End Sub

End Class
