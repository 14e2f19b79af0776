' Three small support types with no shared state between them. The first is an XmlNameTable that
' stores nothing: it hands back the given string, or builds a new one from a character range, so
' equal names need not be the same instance. The second is a borderless, read-only, single-line
' rich text box whose font and height come from Form1, and which carries an integer key. The third
' holds one search hit as text, a node key and an offset.
Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Web
Imports System.Windows.Forms
Imports System.Xml

Public Class NoOpNameTable
 Inherits System.Xml.XmlNameTable

 ''' <summary>
 ''' Returns the argument itself and keeps no record of it, so this table never accumulates names.
 ''' </summary>
 Public Overrides Function Add(ByVal array As String) As String
  Return array
 End Function

 Public Overrides Function Add(ByVal array() As Char, _
                               ByVal offset As Integer, _
                               ByVal length As Integer) As String
  ' A zero length returns the empty string before the String constructor runs. Any other length
  ' builds a fresh string on every call.
  If length = 0 Then Return String.Empty
  Return New String(array, offset, length)
 End Function


 ''' <summary>
 ''' Get works the same way as Add, so a lookup never returns Nothing for a name that was not added.
 ''' </summary>
 Public Overrides Function [Get](ByVal array As String) As String
  Return array
 End Function

 Public Overrides Function [Get](ByVal array() As Char, _
                                 ByVal offset As Integer, _
                                 ByVal length As Integer) As String
  If length = 0 Then Return String.Empty
  Return New String(array, offset, length)
 End Function

End Class 'NoOpNameTable

Friend Class TalteNexTreeNode
 Inherits System.Windows.Forms.RichTextBox
 Friend Sub New()
  ' Font and height come from shared Form1 members, so every node created is sized alike.
  MyBase.Font = Form1.TalteNexTreeNodeFont
  MyBase.BorderStyle = BorderStyle.None
  MyBase.Multiline = False
  MyBase.Height = Form1.TalteNexTreeNodeHeight
  MyBase.CausesValidation = False
  MyBase.DetectUrls = False
  MyBase.ShortcutsEnabled = True
  MyBase.ReadOnly = True
  MyBase.TabStop = True
  MyBase.Visible = True
  MyBase.WordWrap = False
  MyBase.Tag = "xmlmaxtreenode"
 End Sub 'New

 Private _linkedXmlKey As Integer 'holds the XmlDataSet key that this node represents

 Friend Property linkedXmlKey() As Integer
  Get
   Return _linkedXmlKey
  End Get
  Set(ByVal Value As Integer)
   _linkedXmlKey = Value
  End Set
 End Property
End Class 'xmlmaxtreenode

Public Class SearchResults
 Private _result As String = String.Empty
 Private _key As Long    'Key to the node with the result.
 Private _offset As Integer
 ''' <summary>
 ''' Only key can be changed after construction; result and offset stay fixed.
 ''' </summary>
 Public Sub New(ByVal result As String, ByVal key As Long, ByVal offset As Integer)
  _result = result
  _key = key
  _offset = offset
 End Sub 'New
 Public ReadOnly Property result() As String
  Get
   Return Me._result
  End Get
 End Property
 Public Property key() As Long
  Get
   Return Me._key
  End Get
  Set(ByVal Value As Long)
   Me._key = Value
  End Set
 End Property
 Public ReadOnly Property offset() As Integer
  Get
   Return Me._offset
  End Get
 End Property
End Class 'SearchResults
