Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' In the "Globals" collection, so it runs one at a time with the other settings tests.
''' </summary>
<Collection("Globals")>
Public Class OpcijeOperaterTests
    Inherits TestFolder

    <Fact>
    Public Sub SavedToConfigXmlAndReadBackWithAFont()
        ' The settings are saved to config.xml in the folder given to the constructor.
        Dim o As New OpcijeOperater(folder)
        Dim font As New Font(FontFamily.GenericSerif, 13.5F, FontStyle.Bold Or FontStyle.Italic)
        o.IzvjestajFontM = font
        o.PonudeCijeneMaloprodaja = True
        o.InozemniPitajValutaNacin = 3
        o.DostavniceDostavljac = True
        o.SpremiSettings()
        Assert.True(IO.File.Exists(Path.Combine(folder, "config.xml")))

        Dim o2 As New OpcijeOperater(folder)
        ' A second instance reads the file back, so the assertions test the file, not the first
        ' object's memory.
        o2.UcitajSetings()

        Assert.Equal(font.Name, o2.IzvjestajFontM.Name)
        Assert.Equal(13.5F, o2.IzvjestajFontM.Size)
        Assert.True(o2.IzvjestajFontM.Bold AndAlso o2.IzvjestajFontM.Italic)
        Assert.True(o2.PonudeCijeneMaloprodaja)
        ' InozemniPitajValutaNacin is read back as a Byte, so the expected value is cast to Byte.
        Assert.Equal(CByte(3), o2.InozemniPitajValutaNacin)
        Assert.True(o2.DostavniceDostavljac)
    End Sub

    <Fact>
    Public Sub AFontEntryThatIsNoFontIsRefused()
        Dim o As New OpcijeOperater(folder)
        o.SpremiSettings()
        Dim file As String = Path.Combine(folder, "config.xml")

        ' Another serialized type under the font's name is not loaded; the font stays as it was.
        Dim ms As New MemoryStream
        ' A valid serialized object that is not a Font, stored under the font's attribute.
        Call New BinaryFormatter().Serialize(ms, New System.Collections.ArrayList From {"x"})
        Dim xml As New Xml.XmlDocument
        xml.Load(file)
        ' The settings are attributes of the first child element of the document's root.
        Dim el As Xml.XmlElement = CType(xml.DocumentElement.FirstChild, Xml.XmlElement)
        el.SetAttribute("IzvjestajFontM", Convert.ToBase64String(ms.ToArray))
        ' A value that is not base64 at all, for the second font.
        el.SetAttribute("IzvjestajFontV", "nije base64 !")
        xml.Save(file)

        Dim o2 As New OpcijeOperater(folder)
        ' The fonts from before loading are kept, so the assertions can check that loading left
        ' these same objects in place.
        Dim m As Font = o2.IzvjestajFontM, v As Font = o2.IzvjestajFontV
        o2.UcitajSetings()

        ' Assert.Same checks identity: the refused entries did not replace the fonts, not even
        ' with an equal copy.
        Assert.Same(m, o2.IzvjestajFontM)
        Assert.Same(v, o2.IzvjestajFontV)
    End Sub
End Class
