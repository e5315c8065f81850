' Keeps a table of serial ports keyed by port name, each marked present or absent, and round-trips
' that table through one delimited string. A refresh rebuilds the table from such a string, clears
' every present mark, then scans the machine and re-marks or adds each port it finds. Under Mono
' it lists matching device files in /dev; otherwise it runs a WMI query and parses COM numbers
' from device captions. present and list return the entries that the last scan marked present.
Imports System.IO 
Imports System.Net.Sockets
Imports System.Timers
Imports CookComputing.XmlRpc 
Imports System
Imports System.Collections.Generic
Imports System.Net.NetworkInformation
Imports System.Text.RegularExpressions
Imports System.Management

Public Class portlC
	' 16 may 2012
	' may 2014 - upgrade to handle arduino pads in OSX
	'
	'companionlist:
	'uses http://bytes.com/topic/net/insights/797169-accessing-com-ports-using-system-management-namespace

	Public isautomode As Boolean
	''' <summary>
	''' Port table keyed by port name, filled by update and by the text setter.
	''' </summary>
	Public d As Dictionary(Of String, portd)

	''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

	Friend Class ProcessConnection
		''' <summary>
		''' Settings for a local WMI connection: impersonate the caller, use default authentication,
		''' and enable privileges.
		''' </summary>
		Public Shared Function ProcessConnectionOptions() As ConnectionOptions

			Dim options As ConnectionOptions = New ConnectionOptions()

			options.Impersonation = ImpersonationLevel.Impersonate

			options.Authentication = AuthenticationLevel.Default

			options.EnablePrivileges = True

			Return options

		End Function 'ProcessConnectionOptions


		''' <summary>
		''' Builds the scope path from the machine and namespace, e.g. PC1 with \root\CIMV2 gives
		''' \\PC1\root\CIMV2; Connect raises if the namespace cannot be reached.
		''' </summary>
		Public Shared Function ConnectionScope( _
					ByVal machineName As String, _
					ByVal options As ConnectionOptions, _
					ByVal path As String) As ManagementScope

			Dim connectScope As ManagementScope = New ManagementScope()

			connectScope.Path = New ManagementPath("\\" _
						+ machineName + path)

			connectScope.Options = options

			connectScope.Connect()

			Return connectScope

		End Function 'ConnectionScope

	End Class 'ProcessConnection

	''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''


	Private Class COMPortInfo

		Private m_Name As String

		Private m_Description As String

		Property Name() As String

			Get
				Return Me.m_Name
			End Get

			Set(ByVal value As String)

				Me.m_Name = value

			End Set

		End Property

		Property Description() As String

			Get

				Return Me.m_Description

			End Get

			Set(ByVal value As String)

				Me.m_Description = value

			End Set

		End Property

		''' <summary>
		''' Lists working Plug and Play devices (those with no configuration error) whose caption
		''' contains (COMn); devices with no caption or no such suffix are skipped.
		''' </summary>
		Public Shared Function GetCOMPortsInfo() As List(Of COMPortInfo)

			Dim comPortInfoList As New List(Of COMPortInfo)

			Dim options As ConnectionOptions = _
				   portlC.ProcessConnection.ProcessConnectionOptions()

			Dim connectionScope As ManagementScope = _
				  portlC.ProcessConnection.ConnectionScope(Environment.MachineName, options, "\root\CIMV2")

			Dim objectQuery As ObjectQuery = New ObjectQuery("SELECT * FROM Win32_PnPEntity WHERE ConfigManagerErrorCode = 0")

			Dim comPortSearcher As ManagementObjectSearcher = _
					  New ManagementObjectSearcher(connectionScope, objectQuery)

			Using (comPortSearcher)

				Dim caption As String = Nothing

				For Each obj As ManagementObject In comPortSearcher.Get()

					If obj IsNot Nothing Then

						Dim captionObj As Object = obj.Item("Caption")

						If captionObj IsNot Nothing Then

							caption = captionObj.ToString()

							'Use regular expression pattern matching to display name 
							'and description on the combo box

							Dim pattern As String = _
		"(.*)\(COM(\d+)\)"

							Dim match As Match = _
		Regex.Match(caption, pattern)


							' For a caption such as USB Serial Port (COM3), group 2 is 3 and group
							' 1 is the text before it, giving Name COM3 and Description USB Serial
							' Port.
							If match.Success Then

								Dim comPortInfo As New COMPortInfo()

								comPortInfo.Name = "COM" & match.Groups(2).Value 'COM Port
								comPortInfo.Description = match.Groups(1).Value.Trim() 'COM Port Description 

								comPortInfoList.Add(comPortInfo)

							End If

						End If

					End If

				Next obj


			End Using

			Return comPortInfoList

		End Function 'GetCOMPortsInfo

	End Class

	Public Sub New(s As String)

		Me.d = New Dictionary(Of String, portd)
		refresh(s)
	End Sub

	Public Function present() As List(Of portd)
		Dim l As New List(Of portd)
		For Each p As portd In d.Values
			If p.present = True Then
				l.Add(p)
			End If
		Next p
		Return l
	End Function

	''' <summary>
	''' Order matters: assigning text replaces the table from s, reset clears every present mark,
	''' and the scan re-marks what it finds, so ports known only from s stay listed but not present.
	''' </summary>
	Public Sub refresh(s As String)
		text = s
		reset()
		If globals.extd.mono Then
			' mono implementation
			If Not Directory.Exists("/dev/") Then
				Return
			End If

			'arduino pads appear to be ttyUSB*
			'atm switching from tty.usbserial-A40117SM.  ttyDBG too. dunno.
			'may 2014 - arduino pads on the mac are namespaced /dev/cu.usbmodem*
			Try
				Dim dir As New DirectoryInfo("/dev")
				For Each fi As FileInfo In dir.GetFiles("tty.usbserial*")
					globals.extd.dbg(fi.Name)
					update(fi.FullName, fi.FullName)
				Next

				For Each fi As FileInfo In dir.GetFiles("ttyUSB*")
					globals.extd.dbg(fi.Name)
					update(fi.FullName, fi.FullName)
				Next

				For Each fi As FileInfo In dir.GetFiles("cu.usbmodem*")
					globals.extd.dbg(fi.Name)
					update(fi.FullName, fi.FullName)
				Next
			Catch ex As Exception

			End Try

		Else


			For Each c As COMPortInfo In COMPortInfo.GetCOMPortsInfo()
				update(c.Name, c.Description)

			Next
			Return

		End If

	End Sub

	Public Function list() As List(Of portd)
		Dim l As New List(Of portd)
		For Each p As portd In d.Values
			If p.present = True Then
				l.Add(p)
			End If
		Next p
		Return l
	End Function

	''' <summary>
	''' A known port gets the new description and is marked present; an unknown one is added as a
	''' new portd stored under its own port value.
	''' </summary>
	Public Sub update(p As String, ds As String)
		If Me.d.ContainsKey(p) Then
			Me.d(p).description = ds
			Me.d(p).present = True
			Return
		End If

		Dim newp As New portd(p, ds)
		Me.d(newp.port) = newp

	End Sub

	Public Sub reset()
		For Each p As portd In Me.d.Values
			p.present = False
		Next
	End Sub

	''' <summary>
	''' The serialized form is each entry's text followed by |.|, so two ports give A|.|B|.|; an
	''' entry whose text fails is traced and left out.
	''' </summary>
	Public Property text() As String
		Get
			Dim s As String = ""
			For Each kvp As KeyValuePair(Of String, portd) In Me.d
				Try
					s = s & kvp.Value.text & "|.|"
				Catch ex As Exception
					globals.Tracer("portlc issue:" & kvp.Key, 1)
				End Try
			Next
			Return s
		End Get
		Set(value As String)
			' Blank pieces are skipped, a piece that fails to parse is dropped without notice, and
			' a later piece with the same port replaces an earlier one.
			Me.d.Clear()
			For Each pstr As String In globals.split(value, "|.|")
				If pstr.Trim = "" Then
					Continue For
				End If
				Dim p As New portd
				Try
					p.text = pstr
					d(p.port) = p
				Catch ex As Exception

				End Try
			Next
		End Set
	End Property
End Class
