''' <summary>
''' Checks that Form1 shows its caption and resource icon, and drives Form1's private conversion
''' through reflection. Each conversion test writes marker lines to a temp file, reads them back
''' into Form1's private fields, invokes ConvertOldDataToXML and queries the built string as XML
''' with XPath. The tests cover these markers: (..) for the outer folder, {..} and {-} for a
''' subfolder and its end, [..] for an item title, &amp;..&amp; for a shortcut, '..' for text and -
''' for an item end.
''' </summary>
Public Class Form1Tests

    ''' <summary>
    ''' Icons are compared by the bytes Icon.Save writes, because Icon equality compares references,
    ''' not pictures.
    ''' </summary>
    Private Shared Function IconBytes(ByVal ico As System.Drawing.Icon) As Byte()
        Using stream As New MemoryStream
            ico.Save(stream)
            Return stream.ToArray()
        End Using
    End Function

    <Fact>
    Public Sub StartShowsTheIconFromResources()
        ' The generated resource class is not public, so it is looked up by its full type name and
        ' read through a nonpublic static property.
        Dim resources As Type = GetType(Form1).Assembly.GetType("Convert_ftt_to_ftdf.My.Resources.Resources")
        Dim expected As System.Drawing.Icon = resources.GetProperty("exe_icon", BindingFlags.Static Or BindingFlags.NonPublic).GetValue(Nothing)
        Using frm As New Form1
            frm.Show()
            Assert.Equal("Convert old Fast Typing file", frm.Text)
            Assert.Equal(IconBytes(expected), IconBytes(frm.Icon))
        End Using
    End Sub

    ' Reads the lines as Button1_Click does and runs Form1's own conversion on them.
    Private Shared Function Convert(ByVal ParamArray lines() As String) As XmlDocument
        Dim path As String = System.IO.Path.GetTempFileName()
        File.WriteAllLines(path, lines, System.Text.Encoding.Default)
        Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
        Dim doc As New XmlDocument
        Using frm As New Form1
            ' These two fields stand in for what loading a file would fill; the new StringBuilder
            ' gives the conversion an empty buffer to write into.
            GetType(Form1).GetField("maOldData", flags).SetValue(frm, File.ReadAllLines(path, System.Text.Encoding.Default))
            GetType(Form1).GetField("mstrXML", flags).SetValue(frm, New System.Text.StringBuilder)
            GetType(Form1).GetMethod("ConvertOldDataToXML", flags).Invoke(frm, Nothing)
            ' LoadXml throws on malformed output, so every conversion test also checks that the
            ' result is well-formed XML.
            doc.LoadXml(GetType(Form1).GetField("mstrXML", flags).GetValue(frm).ToString())
        End Using
        File.Delete(path)
        Return doc
    End Function

    <Fact>
    Public Sub ConvertsFoldersItemsShortcutsAndText()
        ' {-} closes Sub, so exactly two items must exist: one in Work and one in Sub, with none
        ' duplicated.
        Dim doc As XmlDocument = Convert("(Work)", "[Greeting]", "&hi&", "'Hello'", "'World'", "-",
                                         "{Sub}", "[Inner]", "'x'", "-", "{-}")
        Dim outer As XmlElement = doc.SelectSingleNode("/fast_typing_data_file/folder")
        Assert.Equal("Work", outer.GetAttribute("title"))
        Dim greeting As XmlElement = outer.SelectSingleNode("item")
        Assert.Equal("Greeting", greeting.GetAttribute("title"))
        Assert.Equal("hi", greeting.GetAttribute("shortcut"))
        ' The two quoted lines become one text joined by CRLF; Trim drops whitespace around it.
        Assert.Equal("Hello" & vbCrLf & "World", greeting.SelectSingleNode("text").InnerText.Trim())
        Dim inner As XmlElement = outer.SelectSingleNode("folder[@title='Sub']/item")
        Assert.Equal("Inner", inner.GetAttribute("title"))
        Assert.Equal("x", inner.SelectSingleNode("text").InnerText.Trim())
        Assert.Equal(2, doc.SelectNodes("//item").Count)
    End Sub

    <Fact>
    Public Sub SkipsBlankLinesAndIndentation()
        ' Empty, whitespace-only and tab- or space-indented lines must still yield folder Work
        ' with item A.
        Dim doc As XmlDocument = Convert("", "  (Work)", vbTab & "[A]", "   ", "    'a'", "-")
        Assert.Equal("a", doc.SelectSingleNode("/fast_typing_data_file/folder[@title='Work']/item[@title='A']/text").InnerText.Trim())
    End Sub

    <Fact>
    Public Sub EscapesAmpersandAngleBracketsAndQuotesInText()
        ' Quotes, ampersands and angle brackets in titles and text must round-trip after XML
        ' escaping.
        Dim doc As XmlDocument = Convert("(W""rk)", "{S""b}", "[A & <B> ""C""]", "'x & <y> ""z""'", "-", "{-}")
        Assert.Equal("W""rk", doc.SelectSingleNode("/fast_typing_data_file/folder/@title").Value)
        Dim item As XmlElement = doc.SelectSingleNode("//folder[@title='S""b']/item")
        Assert.Equal("A & <B> ""C""", item.GetAttribute("title"))
        Assert.Equal("x & <y> ""z""", item.SelectSingleNode("text").InnerText.Trim())
    End Sub

    <Fact>
    Public Sub ItemPendingBeforeFolderEndLandsInThatFolder()
        ' Inner has no - line, so {-} must end it inside Sub, and After then belongs to Work.
        Dim doc As XmlDocument = Convert("(Work)", "{Sub}", "[Inner]", "'x'", "{-}", "[After]", "-")
        Assert.NotNull(doc.SelectSingleNode("/fast_typing_data_file/folder/folder[@title='Sub']/item[@title='Inner']"))
        Assert.NotNull(doc.SelectSingleNode("/fast_typing_data_file/folder/item[@title='After']"))
    End Sub

    <Fact>
    Public Sub LastItemWithoutEndLineIsKept()
        ' Input ends without -, yet the pending item Last must still be written with its shortcut
        ' and text.
        Dim doc As XmlDocument = Convert("(Work)", "[First]", "'a'", "-", "[Last]", "&l&", "'b'")
        Dim last As XmlElement = doc.SelectSingleNode("/fast_typing_data_file/folder/item[@title='Last']")
        Assert.Equal("l", last.GetAttribute("shortcut"))
        Assert.Equal("b", last.SelectSingleNode("text").InnerText.Trim())
    End Sub

    <Fact>
    Public Sub FileWithoutOuterFolderLineGivesEmptyTitle()
        ' With no (..) line, an outer folder is still written, with an empty title.
        Dim doc As XmlDocument = Convert("[A]", "'a'", "-")
        Dim outer As XmlElement = doc.SelectSingleNode("/fast_typing_data_file/folder")
        Assert.Equal("", outer.GetAttribute("title"))
        Assert.Equal("A", outer.SelectSingleNode("item/@title").Value)
    End Sub

End Class
