' Stand-in for WMI (System.Management; Mono's throws NotImplementedException): the queries the add-in makes,
' answered from this machine's own facts. A missing or unreadable fact throws ManagementException.
Imports System.IO
Imports System.Text.RegularExpressions

Namespace System.Management
    Public Class ManagementException
        Inherits Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class SelectQuery
        Public ReadOnly Property QueryString As String
        Public Sub New(className As String)
            QueryString = "SELECT * FROM " & className
        End Sub
    End Class

    Public Class ManagementObjectSearcher
        Private ReadOnly query As String
        ''' <summary>
        ''' The scope argument is ignored here, while the real class connects to the named WMI
        ''' namespace.
        ''' </summary>
        Public Sub New(scope As String, queryText As String)
            query = queryText
        End Sub
        Public Sub New(query As SelectQuery)
            Me.query = query.QueryString
        End Sub
        ''' <summary>
        ''' WMI returns a ManagementObjectCollection and applies the whole WHERE clause. This
        ''' returns a list, keeps only a LIKE pattern, matches it against each /proc command line,
        ''' and always adds the current process even when it does not match.
        ''' </summary>
        Public Function [Get]() As List(Of ManagementObject)
            Dim m = Regex.Match(query, "from\s+(\w+)(?:.*like\s+'%?([^'%]*)%?')?", RegexOptions.IgnoreCase)
            Dim cls = m.Groups(1).Value.ToLower(), result As New List(Of ManagementObject)
            If cls = "win32_process" Then
                Dim pattern = m.Groups(2).Value.ToLower(), self = Process.GetCurrentProcess().Id.ToString()
                For Each d In Directory.GetDirectories("/proc")
                    Dim pid = Path.GetFileName(d), cmd = ""
                    Try : cmd = File.ReadAllText(d & "/cmdline").ToLower() : Catch : End Try
                    If pid.All(AddressOf Char.IsDigit) AndAlso (pid = self OrElse cmd.Contains(pattern)) Then result.Add(New ManagementObject(cls))
                Next
            ElseIf {"win32_processor", "win32_baseboard", "win32_bios", "win32_operatingsystem"}.Contains(cls) Then
                ' WMI gives one Win32_Processor object per processor, while this always gives
                ' exactly one object for each of these classes.
                result.Add(New ManagementObject(cls))
            Else
                Throw New ManagementException("Invalid class")
            End If
            Return result
        End Function
    End Class

    Public Class ManagementObject
        Private ReadOnly path As String
        ' path: a class name, or win32_logicaldisk.deviceid="C:"
        Public Sub New(path As String)
            Me.path = path.ToLower()
        End Sub
        Public Sub [Get]()
            If path <> "win32_logicaldisk.deviceid=""c:""" Then Throw New ManagementException("Not found")
        End Sub
        Default Public ReadOnly Property Item(propertyName As String) As Object
            Get
                Select Case path.Split("."c)(0) & "." & propertyName.ToLower()
                    Case "win32_processor.processorid" : Return CpuId()
                    Case "win32_logicaldisk.volumeserialnumber" : Return Fact("/etc/machine-id").Substring(0, 8).ToUpper()
                    Case "win32_baseboard.serialnumber" : Return Fact("/sys/class/dmi/id/board_serial")
                    Case "win32_bios.serialnumber" : Return Fact("/sys/class/dmi/id/product_serial")
                    Case "win32_operatingsystem.caption"
                        Return Regex.Match(Fact("/etc/os-release"), "^PRETTY_NAME=""?(.*?)""?$", RegexOptions.Multiline).Groups(1).Value
                    Case "win32_operatingsystem.version" : Return Fact("/proc/sys/kernel/osrelease")
                    Case "win32_operatingsystem.serialnumber" : Return Fact("/etc/machine-id")
                    Case "win32_process.creationclassname" : Return "Win32_Process"
                End Select
                Throw New ManagementException("Not found")
            End Get
        End Property

        Private Shared Function Fact(name As String) As String
            Dim text = ""
            Try : text = System.IO.File.ReadAllText(name).Trim() : Catch : End Try
            If text = "" Then Throw New ManagementException("Not found: " & name)
            Return text
        End Function

        ' vendor-family-model-stepping (on Arm: implementer, part, ...), from the first processor listed
        Private Shared Function CpuId() As String
            Dim keys = {"vendor_id", "cpu family", "model", "stepping", "CPU implementer", "CPU architecture", "CPU variant", "CPU part", "CPU revision", "Serial"}
            Dim parts = Fact("/proc/cpuinfo").Split(ChrW(10)).Select(Function(l) l.Split(":"c)).
                Where(Function(p) p.Length = 2 AndAlso keys.Contains(p(0).Trim())).GroupBy(Function(p) p(0).Trim()).
                Select(Function(g) g.First()(1).Trim())
            If Not parts.Any() Then Throw New ManagementException("Not found: processorId")
            Return String.Join("-", parts)
        End Function
    End Class
End Namespace
