' Stand-in for the host's helper library (Travcom.Common): string helpers, the password
' cipher, per-user settings kept in the host database, the add-in's own config section,
' and a URL builder.
Imports System.Configuration
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml

Namespace Travcom.Common

    Public Class ExtFunctions

        ''' <summary>1-based; a length of 0 means to the end.</summary>
        Public Shared Function Mid(ByVal text As String, ByVal start As Integer, ByVal length As Integer) As String
            If text Is Nothing OrElse start < 1 OrElse start > text.Length OrElse length < 0 Then Return ""
            If length = 0 OrElse start - 1 + length > text.Length Then Return text.Substring(start - 1)
            Return text.Substring(start - 1, length)
        End Function

        Public Shared Function Left(ByVal text As String, ByVal length As Integer) As String
            Return Strings.Left(text, length)
        End Function

        Public Shared Function Right(ByVal text As String, ByVal length As Integer) As String
            Return Strings.Right(text, length)
        End Function

        ''' <summary>Nothing, DBNull, or empty or blank text.</summary>
        Public Shared Function IsBlank(ByVal value As Object) As Boolean
            If value Is Nothing OrElse IsDBNull(value) Then Return True
            Return TypeOf value Is String AndAlso CStr(value).Trim = ""
        End Function

        Public Shared Function ConvertBlank(ByVal value As Object, ByVal defaultValue As Object) As Object
            Return If(IsBlank(value), defaultValue, value)
        End Function

        Public Shared Function Zlead(ByVal text As String, ByVal width As Integer) As String
            Return text.PadLeft(width, "0"c)
        End Function

        Public Shared Function ProperCase(ByVal text As String) As String
            Return Globalization.CultureInfo.InvariantCulture.TextInfo.ToTitleCase(text.ToLower)
        End Function

        ''' <summary>Whole years from birthDate to asOf; #1/1/1700# as asOf means today.</summary>
        Public Shared Function GetAge(ByVal birthDate As Date, ByVal asOf As Date) As Integer
            If asOf = #1/1/1700# Then asOf = Today
            Dim age As Integer = asOf.Year - birthDate.Year
            If asOf < birthDate.AddYears(age) Then age -= 1
            Return age
        End Function

        Private Shared Function Cipher() As TripleDES
            Dim des As TripleDES = TripleDES.Create()
            Using md5 As MD5 = MD5.Create()
                des.Key = md5.ComputeHash(Encoding.UTF8.GetBytes("Travcom.Common.ExtFunctions"))
            End Using
            des.Mode = CipherMode.ECB
            Return des
        End Function

        Public Shared Function Encrypt(ByVal text As String) As String
            If String.IsNullOrEmpty(text) Then Return ""
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(text)
            Using des As TripleDES = Cipher()
                Return Convert.ToBase64String(des.CreateEncryptor().TransformFinalBlock(bytes, 0, bytes.Length))
            End Using
        End Function

        Public Shared Function Decrypt(ByVal text As String) As String
            If String.IsNullOrEmpty(text) Then Return ""
            Dim bytes As Byte() = Convert.FromBase64String(text)
            Using des As TripleDES = Cipher()
                Return Encoding.UTF8.GetString(des.CreateDecryptor().TransformFinalBlock(bytes, 0, bytes.Length))
            End Using
        End Function

        ''' <summary>Reads each setting for this user (and key) from the host database; a setting with no row takes its default.</summary>
        Public Shared Sub DBLoad(ByVal settings As ApplicationSettingsBase, ByVal connection As ConnectionInfo, ByVal userID As Integer, Optional ByVal key As String = "")
            Dim db As New Data(connection)
            For Each prop As SettingsProperty In settings.Properties
                Dim value As Object = db.ExecuteScalar("SELECT Value FROM UserSettings WHERE UserID=@user AND Application=@app AND SettingKey=@key AND Name=@name",
                                                       SettingParams(settings, userID, key, prop.Name, Nothing))
                settings(prop.Name) = If(IsDBNull(value), prop.DefaultValue, value)
            Next
        End Sub

        ''' <summary>Keeps each setting for this user (and key) in the host database.</summary>
        Public Shared Sub DBSave(ByVal settings As ApplicationSettingsBase, ByVal connection As ConnectionInfo, ByVal userID As Integer, Optional ByVal key As String = "")
            Dim db As New Data(connection)
            For Each prop As SettingsProperty In settings.Properties
                Dim params As IDictionary(Of String, Object) = SettingParams(settings, userID, key, prop.Name, settings(prop.Name))
                db.Execute("DELETE FROM UserSettings WHERE UserID=@user AND Application=@app AND SettingKey=@key AND Name=@name", CommandType.Text, params)
                db.Execute("INSERT INTO UserSettings (UserID, Application, SettingKey, Name, Value) VALUES (@user, @app, @key, @name, @value)", CommandType.Text, params)
            Next
        End Sub

        Private Shared Function SettingParams(ByVal settings As ApplicationSettingsBase, ByVal userID As Integer, ByVal key As String, ByVal name As String, ByVal value As Object) As IDictionary(Of String, Object)
            Return New Dictionary(Of String, Object) From {
                {"user", userID}, {"app", settings.GetType().FullName}, {"key", If(key, "")}, {"name", name}, {"value", If(value, "").ToString}}
        End Function
    End Class

    ''' <summary>The same helpers under a second name.</summary>
    Public Class Functions
        Inherits ExtFunctions
    End Class

    Public Class AssemblySettings
        ''' <summary>The named section of the calling add-in's own .dll.config as name to value; Nothing when there is none.</summary>
        <MethodImpl(MethodImplOptions.NoInlining)>
        Public Shared Function GetConfig(ByVal section As String) As IDictionary
            Dim file As String = Assembly.GetCallingAssembly().Location & ".config"
            If Not IO.File.Exists(file) Then Return Nothing
            Dim doc As New XmlDocument
            doc.Load(file)
            Dim node As XmlNode = doc.SelectSingleNode("/configuration/" & section)
            If node Is Nothing Then Return Nothing
            Dim result As New Specialized.OrderedDictionary
            For Each entry As XmlElement In node.SelectNodes("add")
                result(entry.GetAttribute("key")) = entry.GetAttribute("value")
            Next
            Return result
        End Function
    End Class

    Public Class UrlBuilder
        Public ReadOnly Property Query As New QueryCollection

        ' The caller posts the query to the address itself: only the query is built here.
        Public Sub New(ByVal url As String)
        End Sub

        ''' <summary>Name to value; ToString gives "?name=value&amp;..." URL-encoded.</summary>
        Public Class QueryCollection
            Inherits Dictionary(Of String, String)

            Public Overrides Function ToString() As String
                Return "?" & String.Join("&", Me.Select(Function(p) Uri.EscapeDataString(p.Key) & "=" & Uri.EscapeDataString(If(p.Value, ""))))
            End Function
        End Class
    End Class

End Namespace
