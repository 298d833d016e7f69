' Stand-in for the framework's System.Management (WMI), whose ManagementObjectSearcher.Get throws
' NotImplementedException under Mono; only the members that ACTApplication.vb calls. It answers
' "select * from Win32_Process [where ...]" from the processes running on this machine (/proc):
' Name is the program file's name (for a program that mono runs, the .exe that it runs), ProcessId
' its id, and GetOwner gives the owner's user name and domain. The WHERE clause is evaluated: terms
' Name like "pattern" (WQL's %, _ and [...]) joined by "or". Other classes have no rows.

Public Class ConnectionOptions
End Class

Public Class ManagementScope
    ''' <summary>
    ''' This stub ignores both arguments; the real ManagementScope uses the path and options to
    ''' choose the machine and namespace it connects to.
    ''' </summary>
    Public Sub New(ByVal path As String, ByVal options As ConnectionOptions)
    End Sub
End Class

Public Class ObjectQuery
    Friend ReadOnly QueryString As String

    Public Sub New(ByVal query As String)
        QueryString = query
    End Sub
End Class

Public Class ManagementObjectSearcher
    Private ReadOnly m_Query As ObjectQuery

    Public Sub New(ByVal scope As ManagementScope, ByVal query As ObjectQuery)
        m_Query = query
    End Sub

    Public Function [Get]() As ManagementObjectCollection
        Dim query As Match = Regex.Match(m_Query.QueryString, "^\s*select\s+\*\s+from\s+(\w+)(\s+where\s+(.+))?$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If Not query.Success Then Throw New ArgumentException("Invalid query: " & m_Query.QueryString)

        Dim result As New ManagementObjectCollection
        ' Any class but Win32_Process gives an empty collection here, so the Win32_Thread query in
        ' GetProcessList finds no threads, whereas WMI returns the process's threads.
        If query.Groups(1).Value.ToLower <> "win32_process" Then Return result

        Dim users As New Dictionary(Of String, String)
        For Each line As String In File.ReadAllLines("/etc/passwd")
            Dim fields() As String = line.Split(":"c)
            If fields.Length > 2 AndAlso Not users.ContainsKey(fields(2)) Then users.Add(fields(2), fields(0))
        Next

        For Each folder As String In Directory.GetDirectories("/proc")
            Dim processId As Integer
            If Not Integer.TryParse(Path.GetFileName(folder), processId) Then Continue For
            Dim row As ManagementObject
            Try
                row = Win32Process(folder, processId, users)
            Catch ex As IOException
                Continue For ' the process has ended meanwhile
            End Try
            If Not query.Groups(3).Success OrElse Matches(query.Groups(3).Value, row) Then result.Add(row)
        Next
        Return result
    End Function

    Private Shared Function Win32Process(ByVal folder As String, ByVal processId As Integer, ByVal users As Dictionary(Of String, String)) As ManagementObject
        Dim args() As String = File.ReadAllText(folder & "/cmdline").Split(ChrW(0))
        Dim program As String = args(0)
        If Path.GetFileName(program).StartsWith("mono") Then
            program = args.Skip(1).FirstOrDefault(Function(arg) Not arg.StartsWith("-"))
        End If
        If String.IsNullOrEmpty(program) Then program = File.ReadAllText(folder & "/comm").Trim()

        Dim uid As String = File.ReadAllLines(folder & "/status").First(Function(line) line.StartsWith("Uid:")).Split(ControlChars.Tab)(1)
        Dim owner As String = ""
        users.TryGetValue(uid, owner)

        ' These rows carry only Name and ProcessId; real Win32_Process objects have many more
        ' properties, which GetProcessList would list.
        Return New ManagementObject(owner, New PropertyData("Name", program.Substring(program.LastIndexOfAny({"/"c, "\"c}) + 1)), New PropertyData("ProcessId", CUInt(processId)))
    End Function

    Private Shared Function Matches(ByVal condition As String, ByVal row As ManagementObject) As Boolean
        For Each term As String In Regex.Split(condition, "\s+or\s+", RegexOptions.IgnoreCase)
            Dim likeTerm As Match = Regex.Match(term, "^\s*(\w+)\s+like\s+([""'])(.*)\2\s*$", RegexOptions.IgnoreCase)
            ' Only "like" terms joined by "or" are accepted; any other condition throws here,
            ' although real WQL also allows operators such as = and "and".
            If Not likeTerm.Success Then Throw New ArgumentException("Unsupported condition: " & term)
            If Regex.IsMatch(CStr(row.GetPropertyValue(likeTerm.Groups(1).Value)), LikePattern(likeTerm.Groups(3).Value), RegexOptions.IgnoreCase) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' WQL LIKE as a regular expression: % any run of characters, _ one character, [...] one of a
    ''' set or range (negated by ^); everything else stands for itself.
    ''' </summary>
    Private Shared Function LikePattern(ByVal pattern As String) As String
        Dim result As String = "^"
        Dim i As Integer = 0
        Do While i < pattern.Length
            Dim closing As Integer = pattern.IndexOf("]"c, i)
            If pattern(i) = "%"c Then
                result &= ".*"
            ElseIf pattern(i) = "_"c Then
                result &= "."
            ElseIf pattern(i) = "["c AndAlso closing > i Then
                result &= "[" & pattern.Substring(i + 1, closing - i - 1).Replace("\", "\\") & "]"
                i = closing
            Else
                result &= Regex.Escape(pattern(i))
            End If
            i += 1
        Loop
        Return result & "$"
    End Function
End Class

Public Class ManagementObjectCollection
    Implements IEnumerable

    Private ReadOnly m_Rows As New List(Of ManagementObject)

    Friend Sub Add(ByVal row As ManagementObject)
        m_Rows.Add(row)
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return m_Rows.GetEnumerator()
    End Function
End Class

Public Class ManagementObject
    Private ReadOnly m_Owner As String
    Private ReadOnly m_Properties As PropertyDataCollection

    Friend Sub New(ByVal owner As String, ByVal ParamArray properties() As PropertyData)
        m_Owner = owner
        m_Properties = New PropertyDataCollection(properties)
    End Sub

    Public ReadOnly Property Properties() As PropertyDataCollection
        Get
            Return m_Properties
        End Get
    End Property

    ''' <summary>Property names are matched without regard to case, as WMI does.</summary>
    Public Function GetPropertyValue(ByVal propertyName As String) As Object
        Dim found As PropertyData = m_Properties.Items.FirstOrDefault(Function(p) String.Equals(p.Name, propertyName, StringComparison.OrdinalIgnoreCase))
        If found Is Nothing Then Throw New ArgumentException("Not found: " & propertyName)
        Return found.Value
    End Function

    ''' <summary>Only GetOwner: args(0) the user name, args(1) the domain; returns 0.</summary>
    Public Function InvokeMethod(ByVal methodName As String, ByVal args() As Object) As Object
        If Not String.Equals(methodName, "GetOwner", StringComparison.OrdinalIgnoreCase) Then Throw New ArgumentException("Not found: " & methodName)
        args(0) = m_Owner
        ' The domain here is always the current user's, whoever owns the process; real GetOwner
        ' gives the owner's own domain.
        args(1) = Environment.UserDomainName
        Return 0UI
    End Function
End Class

Public Class PropertyDataCollection
    Friend ReadOnly Items() As PropertyData

    Friend Sub New(ByVal items() As PropertyData)
        Me.Items = items
    End Sub

    Public Function GetEnumerator() As PropertyDataEnumerator
        Return New PropertyDataEnumerator(Items)
    End Function

    Public Class PropertyDataEnumerator
        Private ReadOnly m_Items() As PropertyData
        Private m_Index As Integer = -1

        Friend Sub New(ByVal items() As PropertyData)
            m_Items = items
        End Sub

        Public ReadOnly Property Current() As PropertyData
            Get
                Return m_Items(m_Index)
            End Get
        End Property

        Public Function MoveNext() As Boolean
            m_Index += 1
            Return m_Index < m_Items.Length
        End Function
    End Class
End Class

Public Class PropertyData
    Private ReadOnly m_Name As String
    Private ReadOnly m_Value As Object

    Friend Sub New(ByVal name As String, ByVal value As Object)
        m_Name = name
        m_Value = value
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return m_Name
        End Get
    End Property

    Public ReadOnly Property Value() As Object
        Get
            Return m_Value
        End Get
    End Property
End Class
