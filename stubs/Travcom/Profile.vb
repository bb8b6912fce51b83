' Stand-in for the host's client profile classes (Travcom.Common). Plain enough for
' XmlSerializer, so the host example reads a profile from an XML file.
Namespace Travcom.Common

    Public Class Profile
        Public Property ProfileNumber As String = ""
        Public Property BranchNumber As String = ""
        Public Property IataNumber As String = ""
        Public Property ProfileName As String = ""
        Public Property ProfileAddress As String = ""
        Public Property BookingAgentNumber As String = ""
        Public Property TicketingAgentNumber As String = ""
        Public Property OSAgentNumber1 As String = ""
        Public Property OSAgentNumber2 As String = ""
        Public Property ProfilePhoneNumber As String = ""
        Public Property Passengers As New List(Of PassengerInfo)
        Public Property Phones As New PhoneCollection
        Public Property LoyaltyCards As New LoyaltyCardCollection
        Public Property Address As New AddressInfo
        Public Property CreditCard As New CreditCardInfo
    End Class

    Public Class PassengerInfo
        Public Property ProfileID As Long
        Public Property Prefix As String = ""
        Public Property FirstName As String = ""
        Public Property LastName As String = ""
        Public Property Primary As Boolean
        Public Property Passport As New PassportInfo

        Public ReadOnly Property Name As String
            Get
                Return (FirstName & " " & LastName).Trim
            End Get
        End Property
    End Class

    Public Class PassportInfo
        Public Property Number As String = ""
        ''' <summary>Month and year, "M/YYYY".</summary>
        Public Property ExpireDate As String = ""
    End Class

    Public Class PhoneInfo
        ''' <summary>HOME, OFFICE, MOBILE, FAX or EMAIL.</summary>
        Public Property Type As String = ""
        Public Property Number As String = ""
    End Class

    ''' <summary>The profile's phones, also keyed by type.</summary>
    Public Class PhoneCollection
        Inherits List(Of PhoneInfo)

        Public Overloads Function Contains(ByVal type As String) As Boolean
            Return Exists(Function(p) p.Type = type)
        End Function

        Default Public Overloads ReadOnly Property Item(ByVal type As String) As PhoneInfo
            Get
                Return Find(Function(p) p.Type = type)
            End Get
        End Property
    End Class

    Public Class LoyaltyCardInfo
        Public Property ProfileID As Long
        Public Property Carrier As String = ""
        Public Property Description As String = ""
        Public Property Number As String = ""
        Public Property Expires As String = ""
        Public Property CardHolder As String = ""
    End Class

    ''' <summary>The profile's loyalty cards, also keyed by the passenger's ProfileID.</summary>
    Public Class LoyaltyCardCollection
        Inherits List(Of LoyaltyCardInfo)

        Public Overloads Function Contains(ByVal profileID As Long) As Boolean
            Return IndexOf(profileID) >= 0
        End Function

        Public Overloads Function IndexOf(ByVal profileID As Long) As Integer
            Return FindIndex(Function(c) c.ProfileID = profileID)
        End Function
    End Class

    Public Class AddressInfo
        Public Property Street As String = ""
        Public Property City As String = ""
        Public Property State As String = ""
        Public Property PostalCode As String = ""
        Public Property Country As String = ""

        Public Overrides Function ToString() As String
            Return String.Join(", ", New String() {Street, City, State, PostalCode, Country}.Where(Function(s) Not ExtFunctions.IsBlank(s)))
        End Function
    End Class

    Public Class CreditCardInfo
        Public Property CardHolder As String = ""
        Public Property Company As String = ""
        Public Property Number As String = ""
        Public Property ExpireMonth As String = ""
        Public Property ExpireYear As String = ""

        Public ReadOnly Property ExpireDate As String
            Get
                Return ExpireMonth & "/" & ExpireYear
            End Get
        End Property
    End Class

End Namespace
