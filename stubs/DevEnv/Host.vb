' Stands in for Visual Studio, the add-in's host, which is not to be had here; nothing else of
' Visual Studio is rebuilt. It opens a .sln from the disk, hands the add-in a DTE over it and runs
' the add-in's command, as Visual Studio does when it loads the add-in.
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies
Imports System.Text.RegularExpressions
Imports System.Xml.Linq

''' <summary>
''' Answers the calls made on one EnvDTE interface from the values it was made with: a property get
''' by its name, a call with arguments as "Name(arg)", GetEnumerator by enumerating the value. A
''' value that is an Exception is thrown, and so is NotImplementedException for a member not set.
''' </summary>
Public Class AutomationProxy
    Inherits RealProxy

    Private ReadOnly Values As New Dictionary(Of String, Object)

    Private Sub New(ByVal type As Type)
        MyBase.New(type)
    End Sub

    ''' <summary>Makes a T whose members answer the name, value pairs given.</summary>
    Public Shared Function Make(Of T)(ByVal ParamArray namesAndValues() As Object) As T
        Dim proxy As New AutomationProxy(GetType(T))
        For i As Integer = 0 To namesAndValues.Length - 1 Step 2
            proxy.Values(CStr(namesAndValues(i))) = namesAndValues(i + 1)
        Next
        Return CType(proxy.GetTransparentProxy(), T)
    End Function

    Public Overrides Function Invoke(ByVal msg As IMessage) As IMessage
        Dim c As IMethodCallMessage = CType(msg, IMethodCallMessage)
        Dim key As String = c.MethodName
        If key.StartsWith("get_") Then key = key.Substring(4)
        If c.ArgCount > 0 Then key &= "(" & String.Join(",", c.Args) & ")"
        Dim value As Object = Nothing
        If Not Values.TryGetValue(key, value) Then value = New NotImplementedException(key)
        If TypeOf value Is Exception Then Return New ReturnMessage(CType(value, Exception), c)
        If key = "GetEnumerator" Then value = CType(value, IEnumerable).GetEnumerator()
        Return New ReturnMessage(value, Nothing, 0, c.LogicalCallContext, c)
    End Function
End Class

Public Module Host

    ' DevEnv.exe <path of a .sln>
    Sub Main(ByVal args() As String)
        Dim addIn As New SolutionBackup.Connect()
        addIn.OnConnection(OpenSolution(args(0)), Extensibility.ext_ConnectMode.ext_cm_CommandLine, Nothing, Nothing)
        addIn.Exec(SolutionBackup.Connect.CommandName, vsCommandExecOption.vsCommandExecOptionDoDefault, Nothing, Nothing, False)
    End Sub

    ''' <summary>
    ''' The DTE over the solution at slnPath: one project for each Project line of the .sln. A
    ''' solution whose file does not exist is not saved and has no projects.
    ''' </summary>
    Public Function OpenSolution(ByVal slnPath As String) As DTE
        Dim slnFile As String = Path.GetFullPath(slnPath)
        Dim projects As New List(Of Project)
        If File.Exists(slnFile) Then
            For Each m As Match In Regex.Matches(File.ReadAllText(slnFile), "^Project\(""([^""]*)""\)\s*=\s*""([^""]*)""\s*,\s*""([^""]*)""", RegexOptions.Multiline)
                Dim projFile As String = FullPath(Path.GetDirectoryName(slnFile), m.Groups(3).Value)
                projects.Add(AutomationProxy.Make(Of Project)("Kind", m.Groups(1).Value, "Name", m.Groups(2).Value,
                    "FullName", projFile, "FileName", projFile, "ProjectItems", ReadItems(projFile)))
            Next
        End If
        Dim solution As Solution = AutomationProxy.Make(Of Solution)("FullName", slnFile, "Saved", File.Exists(slnFile),
            "Projects", AutomationProxy.Make(Of Projects)("GetEnumerator", projects))
        Return AutomationProxy.Make(Of DTE)("Solution", solution)
    End Function

    ' a path of the .sln or a project file, with backslashes, made full
    Private Function FullPath(ByVal folder As String, ByVal relative As String) As String
        Return Path.GetFullPath(Path.Combine(folder, relative.Replace("\"c, Path.DirectorySeparatorChar)))
    End Function

    ' the items of a project file that name an existing file, each under the item it depends upon
    Private Function ReadItems(ByVal projFile As String) As ProjectItems
        Dim parentOf As New Dictionary(Of String, String)
        Dim linked As New HashSet(Of String)
        If File.Exists(projFile) Then
            For Each element As XElement In XDocument.Load(projFile).Root.Elements().Where(Function(g) g.Name.LocalName = "ItemGroup").Elements()
                If element.Attribute("Include") Is Nothing Then Continue For
                Dim itemFile As String = FullPath(Path.GetDirectoryName(projFile), element.Attribute("Include").Value)
                If Not File.Exists(itemFile) Then Continue For
                Dim dependentUpon As XElement = element.Elements().FirstOrDefault(Function(c) c.Name.LocalName = "DependentUpon")
                parentOf(itemFile) = If(dependentUpon Is Nothing, "", FullPath(Path.GetDirectoryName(itemFile), dependentUpon.Value))
                If element.Elements().Any(Function(c) c.Name.LocalName = "Link") Then linked.Add(itemFile)
            Next
        End If
        ' an item that depends upon no item of the project stands at the top
        Return ItemsUnder("", parentOf.Keys.ToLookup(Function(f) If(parentOf.ContainsKey(parentOf(f)), parentOf(f), "")), linked)
    End Function

    Private Function ItemsUnder(ByVal parent As String, ByVal children As ILookup(Of String, String), ByVal linked As HashSet(Of String)) As ProjectItems
        Dim items As New List(Of ProjectItem)
        For Each itemFile As String In children(parent)
            Dim isLink As [Property] = AutomationProxy.Make(Of [Property])("Value", linked.Contains(itemFile))
            items.Add(AutomationProxy.Make(Of ProjectItem)("Kind", EnvDTE.Constants.vsProjectItemKindPhysicalFile, "FileCount", CShort(1), "FileNames(1)", itemFile,
                "Properties", AutomationProxy.Make(Of Properties)("Item(IsLink)", isLink), "ProjectItems", ItemsUnder(itemFile, children, linked)))
        Next
        Return AutomationProxy.Make(Of ProjectItems)("GetEnumerator", items)
    End Function

End Module
