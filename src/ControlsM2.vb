Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.Text
Imports System.Xml
Public interface hform
    Inherits IDisposable
    Sub focus()
    Event hclose()
    Sub load()
    Sub close()
End Interface
Public Structure DebuggerVar
    Public name, address, value As String
    Public hub As Integer
    Public length As Integer
    Public val As Double
End Structure
Public Interface candraw
    Sub drawme()
End Interface
''' <summary>
''' Each call returns a Boolean for success, and results come back through ByRef parameters;
''' AtBreakpoint, for example, fills the line, the stack and wl.
''' </summary>
Public Interface Debugger2
    Function DoInit(ByVal port As String, ByVal file As String, ByVal lineNume As List(Of Integer)) As Boolean
    Function DoSingleStep() As Boolean
    Function DoSingleUndo() As Boolean
    Function DoStepOut() As Boolean
    Function DoStepInto() As Boolean
    Function DoRun() As Boolean
    Function DoPause() As Boolean
    Function DoStop() As Boolean
    Function AtBreakpoint(ByRef line As Integer, ByRef stack As List(Of String), ByRef wl As DebuggerVars) As Boolean
    Function Connected() As Boolean
    Function EndWhile(ByVal cont As Boolean) As Boolean
    Function GetVar(ByVal name As String, ByRef val As String) As Boolean
    Function DoUpdateVar(ByVal name As String, ByVal val As String, ByRef wl As DebuggerVars) As Boolean
    Function GetVars(ByRef wl As DebuggerVars) As Boolean
    Sub SyncBreakPoints(ByVal srcIndex As Integer, ByVal lineNume As List(Of Integer))
End Interface
''' <summary>
''' Each value is a distinct power of two, so values can be OR-ed into one Integer and tested with
''' And, e.g. prop Or arduino = 9.
''' </summary>
Public Enum ide
    prop = 1
    bs2 = 2
    picaxe = 4
    arduino = 8
    nxt = 16
    robotc = 32
    pbas = 64
    rpi = 128
    aseba = 256
End Enum
Public Enum runE
    real
    cogm
    hybrid
    blocks
End Enum
Public Structure GridS
    Public htext As Integer
    Public left As Integer
    Public right As Integer
    Public top As Integer
    Public bottom As Integer
    Public vtext As Integer
    Public height As Integer, width As Integer
End Structure
Public Class xmldocument2
    Inherits XmlDocument
    ''' <summary>
    ''' Set only while Loadstream or Loadfile is running; CreateElement checks it for Nothing.
    ''' </summary>
    Dim lineinfo As XmlTextReader
    Public Overrides Function CreateElement(ByVal prefix As String, ByVal localname As String, ByVal nsURI As String) As XmlElement

        ' During a load the reader is positioned on the element being parsed, so the new element
        ' takes that line and column.
        If lineinfo IsNot Nothing Then
            Return New xmlelement2(prefix, localname, nsURI, Me, lineinfo.LineNumber, lineinfo.LinePosition)
        End If
        Return New xmlelement2(prefix, localname, nsURI, Me, 0, 0)
    End Function
    ''' <summary>
    ''' Readers passed here are ignored, so only Loadstream and Loadfile fill the document.
    ''' </summary>
    Public Overrides Sub Load(ByVal reader As System.Xml.XmlReader)
        'do nothing to prevent base version from being used- because you can't override GetLineInfo
        'use LoadStream and LoadFile instead

    End Sub
    Public Function Loadstream(ByVal s As IO.StreamReader) As Boolean
        lineinfo = New XmlTextReader(s)
        ' With no resolver, external DTDs and entities referenced by the XML are not fetched.
        lineinfo.XmlResolver = Nothing
        MyBase.Load(lineinfo)
        ' Cleared so elements created after loading get 0,0 rather than the last reader position.
        lineinfo = Nothing
        Return True
    End Function
    Public Function Loadfile(ByVal s As String) As Boolean
        ' A missing file returns False; parse errors still throw after the Finally block runs.
        If Not IO.File.Exists(s) Then Return False
        Dim t As New XmlTextReader(s)
        t.XmlResolver = Nothing
        lineinfo = t
        Try
            MyBase.Load(lineinfo)
        Finally
            ' Closes the file handle even when parsing throws.
            t.Close()
        End Try
        lineinfo = Nothing
        Return True
    End Function
End Class
Public Class xmlelement2
    Inherits XmlElement
    Implements IXmlLineInfo
    Private _lineNumber As Integer
    Private _linePosition As Integer
    ''' <summary>
    ''' y is the line number and x is the column.
    ''' </summary>
    Friend Sub New(ByVal prefix As String, ByVal localname As String, ByVal nsURI As String, ByVal doc As xmldocument2, ByVal y As Integer, ByVal x As Integer)
        MyBase.New(prefix, localname, nsURI, doc)
        _lineNumber = y
        _linePosition = x
    End Sub
    'IXmlLineInfo Interface
    Public Sub SetLineInfo(ByVal linenum As Integer, ByVal linepos As Integer)
        ' Overwrites the values from creation, e.g. for elements made outside a load that hold
        ' 0,0.
        _lineNumber = linenum
        _linePosition = linepos
    End Sub
    ''' <summary>
    ''' Returns True even for elements holding 0,0.
    ''' </summary>
    Public Function HasLineInfo() As Boolean Implements IXmlLineInfo.HasLineInfo
        Return True
    End Function
    Public ReadOnly Property LineNumber() As Integer Implements IXmlLineInfo.LineNumber
        Get
            Return _lineNumber
        End Get
    End Property
    Public ReadOnly Property LinePosition() As Integer Implements IXmlLineInfo.LinePosition
        Get
            Return _linePosition
        End Get
    End Property
End Class

Public Enum curpos
    none
    placeA
    placeB
    pan
    zoom
End Enum
