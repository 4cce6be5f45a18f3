' Converts a user-chosen legacy .ftt text file into an XML .ftdf file saved beside it, named from
' the same base name. Button1_Click reads the lines into maOldData and creates the shared mstrXML
' builder, which must exist before ConvertOldDataToXML appends to it. ConvertOldDataToXML cleans
' and escapes the lines, then walks them as a marker-driven state machine, holding the pending
' item's title, shortcut and text until BuildItemElement emits and clears them. The finished text
' is parsed into an XmlDocument and saved.
Imports System.Text

Public Class Form1

    Private maOldData() As String
    Private mstrFile As String
    Private mstrXML As StringBuilder

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        OpenFileDialog1.InitialDirectory = My.Application.Info.DirectoryPath
        OpenFileDialog1.Filter = "Old Fast Typing file|*.ftt"
        OpenFileDialog1.FileName = String.Empty
        If OpenFileDialog1.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
            mstrFile = OpenFileDialog1.FileName
            ' Lines are decoded with the system default encoding rather than UTF-8.
            maOldData = System.IO.File.ReadAllLines(mstrFile, System.Text.Encoding.Default)
            mstrXML = New StringBuilder
            ConvertOldDataToXML()


            Dim strNewPath As String = System.IO.Path.GetDirectoryName(mstrFile) & "\" & _
                System.IO.Path.GetFileNameWithoutExtension(mstrFile) & ".ftdf"

            Dim xmlDoc As System.Xml.XmlDocument
            xmlDoc = New System.Xml.XmlDocument()
            ' LoadXml parses the built text, so markup that is not well-formed raises an error
            ' here, before any file is written.
            xmlDoc.LoadXml(mstrXML.ToString)
            xmlDoc.Save(strNewPath)
            mstrXML = Nothing

            MsgBox("The file has been converted and saved as:" & vbCrLf & strNewPath, MsgBoxStyle.Information)
        End If

    End Sub

    Private Sub ConvertOldDataToXML()
        Dim bldFolderXML As StringBuilder
        Dim strFormatted As String
        Dim alistCleanData As List(Of String)
        Dim nLn As Long
        Dim strLine As String

        bldFolderXML = New StringBuilder
        'Trim spaces (tabs) and skip the blank lines
        alistCleanData = New List(Of String)
        For nLn = 0 To maOldData.Length - 1
            ' The trimmed value is written back into maOldData as well as used below.
            maOldData(nLn) = maOldData(nLn).Trim
            strLine = maOldData(nLn)
            If strLine.Length = 0 Then
                Continue For
            End If
            'need to replace the ampersand when it's part of the text
            If Not strLine.StartsWith("&") Then
                ' Escape "&" before "<", ">" and the double quote, or the entities added below would become
                ' "&amp;lt;". Shortcut lines are left unescaped so their leading "&" still marks
                ' them in the parse loop.
                strLine = strLine.Replace("&", "&amp;")
            End If
            strLine = strLine.Replace("<", "&lt;")
            strLine = strLine.Replace(">", "&gt;")
            strLine = strLine.Replace("""", "&quot;")
            alistCleanData.Add(strLine)
        Next nLn

        'At this point, all data has been changed to clean_data
        'Need to find the first line that begins with "(" and ends with ")"

        strFormatted = String.Empty
        For nLn = 0 To alistCleanData.Count - 1
            strLine = alistCleanData(nLn)
            If strLine.StartsWith("(") AndAlso strLine.EndsWith(")") Then
                ' Substring(1, Length - 2) drops the first and last characters, so "(My Texts)"
                ' gives "My Texts". With no such line, the outer folder title stays empty.
                strFormatted = strLine.Substring(1, strLine.Length - 2)
                Exit For
            End If
        Next nLn

        mstrXML.Append("<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf)
        mstrXML.Append("<fast_typing_data_file>" & vbCrLf)

        ' This outer folder stays open through the parse loop and is closed after it.
        mstrXML.Append("<folder title=""" & strFormatted & """>" & vbCrLf)
        Dim strTitle As String = String.Empty
        Dim strShortcut As String = String.Empty
        Dim strText As String = String.Empty

        ' Starting at -1 lets the increment at the top of the loop reach index 0 first.
        nLn = -1
        Do While nLn < alistCleanData.Count - 1
            nLn += 1
            strLine = alistCleanData(nLn)
            ' "{-}" must be tested before "{" because it also starts with "{". It flushes the
            ' pending item, then closes the current folder.
            If strLine.StartsWith("{-}") Then
                mstrXML.Append(BuildItemElement(strTitle, strShortcut, strText))
                mstrXML.Append("</folder>" & vbCrLf)
            ElseIf strLine.StartsWith("{") Then
                mstrXML.Append(BuildItemElement(strTitle, strShortcut, strText))
                ' A "{...}" line flushes the pending item and opens a nested folder titled with
                ' the bracket contents.
                mstrXML.Append("<folder title=""" & strLine.Substring(1, strLine.Length - 2) & """>" & vbCrLf)
            ElseIf strLine.StartsWith("[") Then
                mstrXML.Append(BuildItemElement(strTitle, strShortcut, strText))
                ' A "[...]" line starts a new item, so the previous item is emitted first and its
                ' fields are cleared.
                strTitle = strLine.Substring(1, strLine.Length - 2)
            ElseIf strLine.StartsWith("&") Then
                ' Shortcut lines keep their raw "&" from the cleaning pass. Here the leading "&"
                ' and the last character are removed.
                strShortcut = strLine.Substring(1, strLine.Length - 2)
            ElseIf strLine.StartsWith("'") Then
                ' Text lines accumulate, each ending in a CRLF, until the item is flushed.
                strText &= strLine.Substring(1, strLine.Length - 2) & vbCrLf
            ElseIf strLine.StartsWith("-") Then
                'We have an empty child line. No text
                mstrXML.Append(BuildItemElement(strTitle, strShortcut, strText))
            End If
        Loop

        ' Flush the last item, which may have no "-" line after it.
        mstrXML.Append(BuildItemElement(strTitle, strShortcut, strText))
        mstrXML.Append("</folder>" & vbCrLf)
        mstrXML.Append("</fast_typing_data_file>" & vbCrLf)
    End Sub

    ''' <summary>
    ''' The parameters are ByRef so the resets at the end clear the caller's pending fields. When
    ''' all three are empty, it returns an empty string, so repeated flushes add nothing. For
    ''' example, title "Hi", shortcut "h" and text "Hello" plus CRLF give an opening item tag with
    ''' both attributes, a text block and a closing item tag.
    ''' </summary>
    Private Function BuildItemElement(ByRef title As String, ByRef shortcut As String, ByRef text As String) As String
        Dim strFormatted As String = String.Empty

        If title <> String.Empty Then
            strFormatted &= "<item title=""" & title & """"
        End If

        If shortcut <> String.Empty Then
            strFormatted &= " shortcut=""" & shortcut & """"
        End If

        If strFormatted <> String.Empty Then
            strFormatted &= ">" & vbCrLf
        End If

        If text <> String.Empty Then
            strFormatted &= "<text>" & vbCrLf & text & vbCrLf & "</text>" & vbCrLf
        End If

        If strFormatted <> String.Empty Then
            strFormatted &= "</item>" & vbCrLf
        End If

        title = String.Empty
        shortcut = String.Empty
        text = String.Empty

        Return strFormatted
    End Function

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Sets the form's icon from the project resources when the form loads.
        Me.Icon = My.Resources.exe_icon
    End Sub

End Class
