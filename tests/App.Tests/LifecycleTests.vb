Imports System.IO
Imports System.Security.Cryptography
Imports ZenviNorLifecycle

Namespace RalmeLix.Tests

''' <summary>The rules of signed documents and of the update download.</summary>
Public Class LifecycleTests

    <Fact>
    Public Sub SignedDocumentsRefuseAnythingButPayloadDotValidSignature()
        Assert.Throws(Of InvalidDataException)(Function() SignedDocuments.Read(Nothing, "Update"))
        Assert.Throws(Of InvalidDataException)(Function() SignedDocuments.Read(New String("a"c, 2 * 1024 * 1024 + 1), "Update"))
        Assert.Equal("Expected a signed ZenviNor document (payload.signature).", Assert.Throws(Of InvalidDataException)(Function() SignedDocuments.Read("e30.c2ln.c2ln", "Update")).Message)
        Assert.Equal("Invalid base64url.", Assert.Throws(Of InvalidDataException)(Function() SignedDocuments.Read("e30=.c2ln", "Update")).Message)
        Assert.Equal("Invalid ZenviNor signature.", Assert.Throws(Of CryptographicException)(
            Function() SignedDocuments.Read("e30." & Convert.ToBase64String(New Byte(383) {}).TrimEnd("="c).Replace("/"c, "_"c), "Update")).Message)
    End Sub

    <Fact>
    Public Sub SignedDocumentFieldsAreStrictlyTyped()
        Dim document = SignedDocuments.ParseJson(Text.Encoding.UTF8.GetBytes(
            "{""Name"":""x"",""Empty"":null,""Count"":2.0,""Half"":2.5,""Yes"":true,""Quoted"":""5"",""List"":[""a"",""A""],""Twice"":[""a"",""a""],""Blank"":[""""]," &
            """Utc"":""2026-01-02T03:04:05Z"",""Zero"":""2026-01-02T03:04:05+00:00"",""Local"":""2026-01-02T03:04:05+02:00""}"))
        Assert.Equal("x", SignedDocuments.Text(document, "Name"))
        Assert.Equal(String.Empty, SignedDocuments.Text(document, "Empty", True))
        Assert.Equal("Expected text: Empty", Assert.Throws(Of InvalidDataException)(Function() SignedDocuments.Text(document, "Empty")).Message)
        Assert.Equal("Missing field: Gone", Assert.Throws(Of InvalidDataException)(Function() SignedDocuments.Text(document, "Gone", True)).Message)
        Assert.Equal(2, SignedDocuments.Number(document, "Count", 1, 2))
        For Each refused In {({"Half", "1"}), ({"Yes", "1"}), ({"Quoted", "1"}), ({"Count", "3"})}
            Assert.Throws(Of InvalidDataException)(Function() SignedDocuments.Number(document, refused(0), CInt(refused(1)), 10))
        Next
        Assert.True(SignedDocuments.Flag(document, "Yes"))
        Assert.Throws(Of InvalidDataException)(Function() SignedDocuments.Flag(document, "Quoted"))
        Assert.Equal({"a", "A"}, SignedDocuments.Strings(document, "List"))
        For Each refused In {"Twice", "Blank", "Name"}
            Assert.Throws(Of InvalidDataException)(Function() SignedDocuments.Strings(document, refused))
        Next
        Assert.Equal(New DateTime(2026, 1, 2, 3, 4, 5, DateTimeKind.Utc), SignedDocuments.UtcDate(document, "Utc").Value)
        Assert.Equal(SignedDocuments.UtcDate(document, "Utc"), SignedDocuments.UtcDate(document, "Zero"))
        Assert.Throws(Of InvalidDataException)(Function() SignedDocuments.UtcDate(document, "Local"))
        Assert.Null(SignedDocuments.UtcDate(document, "Empty", True))
        Assert.Equal(New Version(1, 2, 3), SignedDocuments.ProductVersion("1.2.3"))
        Assert.Throws(Of InvalidDataException)(Function() SignedDocuments.ProductVersion("1.2"))
        Assert.Throws(Of InvalidDataException)(Function() SignedDocuments.ParseJson(Text.Encoding.UTF8.GetBytes("[1]")))
    End Sub

    <Fact>
    Public Sub UpdatesComeOnlyFromPlainHttpsUrls()
        Assert.Equal("updates.example.com", ProductLifecycle.SecureUri("https://updates.example.com/dashboard.json").Host)
        For Each refused In {"http://updates.example.com/a", "https://user:secret@updates.example.com/a", "https://updates.example.com/a#part", "updates.example.com/a"}
            Assert.Throws(Of InvalidDataException)(Function() ProductLifecycle.SecureUri(refused))
        Next
    End Sub

    <Fact>
    Public Sub DownloadedPackageMustHaveTheSignedSizeAndHash()
        Using home As New TestHome()
            Dim package = Path.Combine(home.Root, "update.zip")
            File.WriteAllText(package, "package")
            Dim hash = BitConverter.ToString(SHA256.Create().ComputeHash(File.ReadAllBytes(package))).Replace("-", "").ToLowerInvariant()
            Dim update = New Dictionary(Of String, Object) From {{"PackageBytes", 7}, {"PackageSha256", hash}}
            ProductLifecycle.VerifyPackage(update, package)
            update("PackageBytes") = 8
            Assert.Equal("Update download is incomplete.", Assert.Throws(Of InvalidDataException)(Sub() ProductLifecycle.VerifyPackage(update, package)).Message)
            update("PackageBytes") = 7
            File.WriteAllText(package, "Package")
            Assert.Equal("Update package hash mismatch.", Assert.Throws(Of CryptographicException)(Sub() ProductLifecycle.VerifyPackage(update, package)).Message)
        End Using
    End Sub

End Class

End Namespace
