' Verifies and reads signed JSON documents of the form "payload.signature", where both parts are
' base64url. Read checks an RSA SHA-256 PKCS#1 signature against the embedded public key, then
' parses the payload and enforces the key ID, the schema version and the document kind. Text,
' Number, Flag, Strings and UtcDate then pull typed fields from the parsed dictionary. Each throws
' InvalidDataException on a missing or wrong-shaped field, so callers handle one error type.
' AtomicWrite and CleanupFile write text through a temporary file and remove leftovers.
Imports System.IO
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization

Namespace ZenviNorLifecycle
Public NotInheritable Class SignedDocuments
    ''' <summary>
    ''' Read rejects any document whose KeyId field differs from this value.
    ''' </summary>
    Public Const KeyId = "zenvinor-standalone-2026"
    Public Const PublicKey = "<RSAKeyValue><Modulus>yW0WlaEcmq67v5NMdiEaSXgKqTczW885DO14eo2n/B1r924WTPGQcw0064JIH1QdoUZDyNFnnn4zb83AeUIp7ebSOZNhctzJmMjjVmeZGrzLwSllOcWwAlC6LMw4lIGjM6oj02gv1V3ZJ0wbkph4XJjniJ+16StHyYmdaUodD5szTeN8FVkiz0LM8JW7t7VQt+bahJr96yuXK4HwojcL5HoElHPbXYRni1sMwCTFUu5Rg6EhXpLN9PKlL/DabSmqYcpDftLAh0zYUMwVX6zE+udWQj8lUcQfyxw53jp+Z6j8VQlV294UF4e3Lis+3kQMuU6lKaObElF/V2aTvcG38ulh77kEL1ouhq6/EvKFWPX1AEWYA3DHQpphIz+h1OAysqFeW/NO9s+D8Of7MepcoTwAq0IUNUw/rH/ixAHutGar9c13LbGH5YIdTDjqkDo4Qr556aA8Gh4FbEJsw5ll5kC+XFR6G8C4Nk10dTQDqCn1PP/rx5jRWE8p9V31O+kJ</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The order matters: size check, split, decode, verify, and only then parse. No unverified
    ''' JSON is ever interpreted. A License needs SchemaVersion 2 and may omit Kind; if Kind is
    ''' present, it must be "License". Every other kind needs SchemaVersion 1 and a Kind equal to
    ''' the kind argument.
    ''' </summary>
    Public Shared Function Read(signedText As String, kind As String) As Dictionary(Of String, Object)
        ' The limit counts characters of the whole signed text, before any decoding.
        If signedText Is Nothing OrElse signedText.Length > 2 * 1024 * 1024 Then Throw New InvalidDataException("Signed document is missing or exceeds 2 MB.")
        ' There must be exactly one dot. "abc.def" passes; "a.b.c" and "abc" are rejected.
        Dim parts = signedText.Trim().Split("."c)
        If parts.Length <> 2 Then Throw New InvalidDataException("Expected a signed ZenviNor document (payload.signature).")
        Dim data = Decode(parts(0)), signature = Decode(parts(1))
        Using verifier = RSA.Create()
            verifier.FromXmlString(PublicKey)
            ' The signature covers the decoded payload bytes, not the base64url text.
            If Not verifier.VerifyData(data, signature, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1) Then Throw New CryptographicException("Invalid ZenviNor signature.")
        End Using
        Dim document = ParseJson(data)
        ' This runs before the KeyId check, so a License without SchemaVersion gets this specific
        ' message rather than a missing-field error.
        If kind = "License" AndAlso Not document.ContainsKey("SchemaVersion") Then Throw New InvalidDataException("Legacy development license: reissue it with the current schema-2 ZenviNor License Generator.")
        If Text(document, "KeyId") <> KeyId Then Throw New InvalidDataException("Unsupported signing key ID.")
        If Number(document, "SchemaVersion", 1, Integer.MaxValue) <> If(kind = "License", 2, 1) Then Throw New InvalidDataException("Unsupported " & kind & " schema. Reissue development licenses with the current generator.")
        If kind <> "License" AndAlso Text(document, "Kind") <> kind Then Throw New InvalidDataException("Wrong signed document kind: expected " & kind & ".")
        If kind = "License" AndAlso document.ContainsKey("Kind") AndAlso Text(document, "Kind") <> "License" Then Throw New InvalidDataException("This document is not a license.")
        Return document
    End Function

    Public Shared Function ParseJson(data As Byte()) As Dictionary(Of String, Object)
        ' DeserializeObject gives Dictionary(Of String, Object) for objects, which the accessor
        ' functions below rely on. RecursionLimit caps the nesting depth at 32.
        Dim serializer As New JavaScriptSerializer() With {.MaxJsonLength = 2 * 1024 * 1024, .RecursionLimit = 32}
        ' Invalid UTF-8 throws instead of being replaced. A top-level array or scalar fails the
        ' TryCast and is rejected.
        Dim document = TryCast(serializer.DeserializeObject((New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False, throwOnInvalidBytes:=True)).GetString(data)), Dictionary(Of String, Object))
        If document Is Nothing Then Throw New InvalidDataException("A JSON object is required.")
        Return document
    End Function

    Private Shared Function Decode(value As String) As Byte()
        ' Only the unpadded base64url alphabet is accepted, so '=', '+', '/' and whitespace are
        ' all rejected.
        If value.Length = 0 OrElse Not Regex.IsMatch(value, "\A[A-Za-z0-9_-]+\z") Then Throw New InvalidDataException("Invalid base64url.")
        Dim encoded = value.Replace("-"c, "+"c).Replace("_"c, "/"c)
        ' Padding brings the length to a multiple of 4. A length of 6 gets (4 - 2) Mod 4 = 2 pads,
        ' and a length of 8 gets 0. A length of 5 gets 3 pads, and FromBase64String then throws
        ' FormatException.
        encoded &= New String("="c, (4 - encoded.Length Mod 4) Mod 4)
        Return Convert.FromBase64String(encoded)
    End Function

    ''' <summary>
    ''' A missing key always throws. An explicit null returns "" only when nullable is True. Any
    ''' non-string value throws.
    ''' </summary>
    Public Shared Function Text(data As Dictionary(Of String, Object), name As String, Optional nullable As Boolean = False) As String
        Dim value As Object = Nothing
        If Not data.TryGetValue(name, value) Then Throw New InvalidDataException("Missing field: " & name)
        If value Is Nothing AndAlso nullable Then Return String.Empty
        Dim textValue = TryCast(value, String)
        If textValue Is Nothing Then Throw New InvalidDataException("Expected text: " & name)
        Return textValue
    End Function

    Public Shared Function Number(data As Dictionary(Of String, Object), name As String, minimum As Integer, maximum As Integer) As Integer
        Dim value As Object = Nothing
        ' Booleans and strings are rejected first, because Convert.ToDecimal would otherwise
        ' accept "5" or True.
        If Not data.TryGetValue(name, value) OrElse value Is Nothing OrElse TypeOf value Is Boolean OrElse TypeOf value Is String Then Throw New InvalidDataException("Expected integer: " & name)
        Dim numberValue As Decimal = Convert.ToDecimal(value, CultureInfo.InvariantCulture)
        ' Comparing as Decimal avoids overflow before the range check. For example, 2.5 fails the
        ' truncation test and 1e12 fails the maximum, while 3.0 equals its truncation and returns
        ' 3.
        If numberValue <> Decimal.Truncate(numberValue) OrElse numberValue < minimum OrElse numberValue > maximum Then Throw New InvalidDataException("Out-of-range integer: " & name)
        Return Decimal.ToInt32(numberValue)
    End Function

    Public Shared Function Flag(data As Dictionary(Of String, Object), name As String) As Boolean
        Dim value As Object = Nothing
        If Not data.TryGetValue(name, value) OrElse Not TypeOf value Is Boolean Then Throw New InvalidDataException("Expected Boolean: " & name)
        Return DirectCast(value, Boolean)
    End Function

    Public Shared Function Strings(data As Dictionary(Of String, Object), name As String) As List(Of String)
        Dim value As Object = Nothing
        ' A String is itself IEnumerable of Char, so it is excluded explicitly.
        If Not data.TryGetValue(name, value) OrElse TypeOf value Is String OrElse TypeOf value IsNot System.Collections.IEnumerable Then Throw New InvalidDataException("Expected array: " & name)
        Dim items As New List(Of String)
        For Each item In DirectCast(value, System.Collections.IEnumerable)
            If Not TypeOf item Is String OrElse String.IsNullOrWhiteSpace(DirectCast(item, String)) Then Throw New InvalidDataException("Expected nonempty text in " & name)
            ' Duplicates are found with the default case-sensitive comparison, and input order is
            ' kept.
            If items.Contains(DirectCast(item, String)) Then Throw New InvalidDataException("Duplicate entry in " & name)
            items.Add(DirectCast(item, String))
        Next
        Return items
    End Function

    Public Shared Function UtcDate(data As Dictionary(Of String, Object), name As String, Optional nullable As Boolean = False) As DateTime?
        ' When nullable is True, both null and "" return Nothing.
        Dim value = Text(data, name, nullable)
        If value.Length = 0 AndAlso nullable Then Return Nothing
        Dim parsed As DateTimeOffset
        ' The regex checks only the UTC suffix, and TryParse validates the rest. A value ending in
        ' "+02:00" is rejected even though it parses.
        If Not Regex.IsMatch(value, "(Z|[+]00:00)\z") OrElse Not DateTimeOffset.TryParse(value, CultureInfo.InvariantCulture, DateTimeStyles.None, parsed) Then Throw New InvalidDataException("Expected UTC ISO date: " & name)
        Return parsed.UtcDateTime
    End Function

    Public Shared Function ProductVersion(value As String) As Version
        If Not Regex.IsMatch(value, "\A[0-9]+[.][0-9]+[.][0-9]+\z") Then Throw New InvalidDataException("Expected major.minor.patch: " & value)
        Return Version.Parse(value)
    End Function

    Public Shared Function Hash(text As String) As String
        Using sha = SHA256.Create()
            ' Trimming first means surrounding whitespace does not change the hash. The output is
            ' 64 lowercase hex characters.
            Return BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(text.Trim()))).Replace("-", String.Empty).ToLowerInvariant()
        End Using
    End Function

    Public Shared Sub AtomicWrite(path As String, text As String)
        Directory.CreateDirectory(System.IO.Path.GetDirectoryName(path))
        ' The temporary file sits beside the target with a random name. File.Replace needs both
        ' files on the same volume, and concurrent writers do not collide.
        Dim temp = path & "." & Guid.NewGuid().ToString("N") & ".tmp"
        Dim failure As Exception = Nothing
        Try
            File.WriteAllText(temp, text, New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False))
            ' Passing Nothing as the backup name means no backup copy is kept. After success, the
            ' temporary file no longer exists, and cleanup does nothing.
            If File.Exists(path) Then File.Replace(temp, path, Nothing) Else File.Move(temp, path)
        Catch ex As Exception
            failure = ex
            Throw
        Finally
            ' This runs on success and failure alike. Passing the failure lets a cleanup error
            ' report both problems.
            CleanupFile(temp, failure)
        End Try
    End Sub

    ''' <summary>
    ''' A missing file is not an error. A throw from Finally replaces any exception in flight, which
    ''' is why the original error is carried inside the AggregateException. Without an operation
    ''' error, a cleanup failure becomes an IOException.
    ''' </summary>
    Public Shared Sub CleanupFile(path As String, operationError As Exception)
        Try
            If File.Exists(path) Then File.Delete(path)
        Catch cleanupError As Exception
            If operationError IsNot Nothing Then Throw New AggregateException("Operation failed: " & operationError.Message & "; cleanup also failed: " & path, operationError, cleanupError)
            Throw New IOException("Cleanup failed: " & path, cleanupError)
        End Try
    End Sub
End Class
End Namespace
