Imports System.Text.RegularExpressions

''' <summary>
''' Edits or creates the XML declaration. It opens with the values of the existing declaration
''' when the given list item is one, and on OK leaves the new "&lt;?xml ...?&gt;" text in
''' Form1.XmlDeclarationText and sets Form1.addXMLDeclaration.
''' </summary>
Partial Public Class Xmldeclaration
    Inherits Form

    ''' <summary>
    ''' The list item text given to the constructor; it is never Nothing, since Nothing becomes an
    ''' empty string.
    ''' </summary>
    Private itemText As String

    ''' <param name="item">The list item of the declaration or of the first node.</param>
    Public Sub New(ByVal item As String)
        InitializeComponent()
        itemText = If(item, String.Empty)
    End Sub

    Private Sub Xmldeclaration_Load(ByVal sender As Object, ByVal e As EventArgs)
        Me.CenterToParent()
        Dim declaration As String = itemText
        ' Cuts everything from "&v=" onward, so "<?xml version=""1.0""?>&v=2" is read as just the
        ' declaration.
        If declaration.Contains("&v=") Then
            declaration = declaration.Substring(0, declaration.IndexOf("&v="))
        End If
        declaration = declaration.Trim()
        Dim version As String = "1.0"
        Dim standalone As String = String.Empty
        ' The encoding box first shows Form1.enc's name, or UTF-8 when there is none; a real
        ' declaration then replaces it, with an empty value if it has no encoding attribute.
        cboEncoding.Text = If(Form1.enc IsNot Nothing, Form1.enc.WebName.ToUpperInvariant(), "UTF-8")
        If declaration.StartsWith("<?xml ") Then
            version = PseudoAttribute(declaration, "version", version)
            cboEncoding.Text = PseudoAttribute(declaration, "encoding", String.Empty)
            standalone = PseudoAttribute(declaration, "standalone", String.Empty)
        End If
        ' FindStringExact returns -1 for a value not in the list, so Math.Max falls back to the
        ' first item.
        cboVersion.SelectedIndex = Math.Max(0, cboVersion.FindStringExact(version))
        cboStandalone.SelectedIndex = Math.Max(0, cboStandalone.FindStringExact(standalone))
    End Sub

    Private Shared Function PseudoAttribute(ByVal declaration As String, ByVal name As String, ByVal defaultValue As String) As String
        ' The closing quote must match the opening one through \1, so encoding='UTF-8' yields
        ' UTF-8 but encoding='UTF-8" does not match and the default is returned.
        Dim m As Match = Regex.Match(declaration, "\b" & name & "\s*=\s*(['""])(?<v>[^'""]*)\1")
        If m.Success Then Return m.Groups("v").Value
        Return defaultValue
    End Function

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim version As String = cboVersion.Text.Trim()
        Dim encodingName As String = cboEncoding.Text.Trim()
        Dim standalone As String = cboStandalone.Text.Trim().ToLowerInvariant()
        ' Each failed check shows a warning and returns, leaving the dialog open and Form1
        ' unchanged.
        If version <> "1.0" AndAlso version <> "1.1" Then
            MessageBox.Show("The version must be 1.0 or 1.1.", "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' An empty encoding name passes and is left out of the declaration.
        If encodingName.Length > 0 AndAlso Not Regex.IsMatch(encodingName, "^[A-Za-z][A-Za-z0-9._\-]*$") Then
            MessageBox.Show("The encoding name is not valid.", "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If standalone.Length > 0 AndAlso standalone <> "yes" AndAlso standalone <> "no" Then
            MessageBox.Show("Standalone must be yes, no or empty.", "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' With version 1.1, no encoding and standalone "yes", this builds <?xml version="1.1"
        ' standalone="yes"?>.
        Dim declaration As String = "<?xml version=""" & version & """"
        If encodingName.Length > 0 Then declaration &= " encoding=""" & encodingName & """"
        If standalone.Length > 0 Then declaration &= " standalone=""" & standalone & """"
        declaration &= "?>"
        Form1.XmlDeclarationText = declaration
        Form1.addXMLDeclaration = True
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' Cancel leaves Form1.XmlDeclarationText and Form1.addXMLDeclaration as they were.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

End Class
