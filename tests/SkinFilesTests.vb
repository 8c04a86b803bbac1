''' <summary>
''' Checks the shipped skin and language file against the controls that Skin binds. Skin itself
''' cannot be loaded here, so its fields are read from the built program's metadata.
''' </summary>
Public Class SkinFilesTests
    ''' <summary>
    ''' The caption attribute of each control type that LanguageFix translates.
    ''' </summary>
    Private Shared ReadOnly CaptionOf As New Dictionary(Of String, String) From {
        {"Button", "Content"}, {"Label", "Content"}, {"RadioButton", "Content"}, {"CheckBox", "Content"},
        {"TabItem", "Header"}, {"MenuItem", "Header"}, {"GroupBox", "Header"}, {"TextBlock", "Text"}}

    ''' <summary>
    ''' Name and type of each field of Skin whose type lies in System.Windows.Controls.
    ''' </summary>
    Private Shared Function BoundControls() As Dictionary(Of String, String)
        Dim bound As New Dictionary(Of String, String)
        Using pe As New PEReader(File.OpenRead(Path.Combine(AppContext.BaseDirectory, "DrameTec.exe")))
            Dim md As MetadataReader = pe.GetMetadataReader()
            ' Single throws unless exactly one type in the program is named Skin, whatever its
            ' namespace.
            Dim skin = md.TypeDefinitions.Select(Function(h) md.GetTypeDefinition(h)).Single(Function(t) md.GetString(t.Name) = "Skin")
            For Each handle In skin.GetFields()
                Dim field = md.GetFieldDefinition(handle)
                Dim blob = md.GetBlobReader(field.Signature)
                ' The header comes first in a field signature, and the field's type follows it.
                blob.ReadSignatureHeader()
                ' Only plain class or structure types pass, so arrays, generic instances and
                ' primitives such as String are skipped.
                If blob.ReadSignatureTypeCode() <> SignatureTypeCode.TypeHandle Then Continue For
                Dim typeHandle = blob.ReadTypeHandle()
                ' Controls are defined in another assembly and appear as type references, so types
                ' defined in the program itself are skipped.
                If typeHandle.Kind <> HandleKind.TypeReference Then Continue For
                Dim type = md.GetTypeReference(CType(typeHandle, TypeReferenceHandle))
                If md.GetString(type.Namespace) = "System.Windows.Controls" Then
                    bound.Add(md.GetString(field.Name), md.GetString(type.Name))
                End If
            Next
        End Using
        Return bound
    End Function

    <Fact>
    Public Sub SkinHoldsEveryBoundControlWithItsTypeAndCaption()
        Dim bound = BoundControls()
        ' Without this, an empty result would let the loop below pass without checking anything.
        Assert.NotEmpty(bound)
        Dim skin = XDocument.Load(Path.Combine(AppContext.BaseDirectory, "skin", "Default.xaml"))
        For Each control In bound
            ' The unqualified Name attribute is matched, so an x:Name in the XAML namespace would
            ' not count.
            Dim found = skin.Descendants().Where(Function(e) CStr(e.Attribute("Name")) = control.Key).ToList()
            Assert.True(found.Count = 1, control.Key + " is not in the skin once")
            ' The element's local name must equal the field's type, so a field of type Button must
            ' be a Button element.
            Assert.Equal(control.Value, found(0).Name.LocalName)
            ' Types missing from CaptionOf need no caption.
            If CaptionOf.ContainsKey(control.Value) Then
                Assert.False(String.IsNullOrEmpty(CStr(found(0).Attribute(CaptionOf(control.Value)))), control.Key + " has no caption")
            End If
        Next
    End Sub

    <Fact>
    Public Sub LanguageFileStartsWithBelbeNoAndTranslatesEveryCaptionedControl()
        Dim lang As New Xml.XmlDocument()
        lang.Load(Path.Combine(AppContext.BaseDirectory, "lang", "german.xml"))
        ' FirstChild must be the root element, so an XML declaration or comment before it makes
        ' this fail.
        Assert.Equal("BelbeNo", lang.FirstChild.Name)
        Dim entries = lang.FirstChild.ChildNodes.OfType(Of Xml.XmlElement)().ToList()
        Dim translatable = BoundControls().Where(Function(c) CaptionOf.ContainsKey(c.Value)).Select(Function(c) c.Key)
        ' Comparing the sorted names requires each captioned control to have exactly one entry and
        ' allows no extra entries.
        Assert.Equal(translatable.OrderBy(Function(n) n), entries.Select(Function(e) e.Name).OrderBy(Function(n) n))
        ' GetAttribute returns an empty string when the attribute is absent, so entries without a
        ' string attribute fail too.
        Assert.All(entries, Sub(e) Assert.NotEqual("", e.GetAttribute("string")))
    End Sub
End Class
