' Keeps user settings and form geometry in the registry key held by R, and each read falls back to
' a caller-supplied default when the value is absent. Form geometry is saved under a
' "DialogSettings\<form name>" subkey, so Load and Save pair by form name, and a restored form
' that lies outside its screen is moved back onto it.
Imports Microsoft.Win32
Imports System.Windows.Forms


''' <summary>
''' Stores settings under HKCU\Software\GalroVia\SolutionBackup. The key is opened, or created if
''' absent, when the instance is built.
''' </summary>
Public Class SolutionSettingsManager

    Private _prefix As String = "CustomSettings"


    Public Sub New(ByVal SettingsPrefix As String)
        _prefix = SettingsPrefix
    End Sub


    Public Property Prefix() As String
        Get
            Return _prefix
        End Get
        Set(ByVal value As String)
            _prefix = value
        End Set
    End Property


    Public Property [ArchiveFilename]() As String
        Get
            ' The $(...) placeholders in the default are returned as stored; nothing in this class
            ' expands them.
            Return CStr(LoadRegistrySetting("ArchiveFilename", "$(USERDOCUMENTS)$(SelectedItemName)_$(DATETIME).zip"))
        End Get
        Set(ByVal value As String)
            SaveRegistrySetting("ArchiveFilename", value)
        End Set
    End Property


    ' load Form location and size
    Public Sub LoadFormLocationSize(ByVal F As Form)
        Dim SK As String = "DialogSettings\" & F.Name
        ' A stored value may be missing, and then the form's current dimension is the default, so
        ' a first run keeps the designer size.
        F.Width = CInt(LoadRegistrySetting("Width", F.Width, SK))
        F.Height = CInt(LoadRegistrySetting("Height", F.Height, SK))
        F.Top = CInt(LoadRegistrySetting("Top", F.Top, SK))
        F.Left = CInt(LoadRegistrySetting("Left", F.Left, SK))

        ' se il form è fuori schermo, riportalo in posizione visibile
        Dim Bnds As Rectangle = Screen.GetBounds(F)
        ' Contains needs the whole form inside the screen: with bounds 0,0,1920,1080, a form at
        ' Left 1800 and Width 400 ends at 2200 and is moved to 0,0, keeping its size.
        If Not Bnds.Contains(F.Bounds) Then
            F.Location = Bnds.Location
        End If
    End Sub


    ' save Form location and size
    Public Sub SaveFormLocationSize(ByVal F As Form)
        Dim SK As String = "DialogSettings\" & F.Name
        SaveRegistrySetting("Width", F.Width, SK)
        SaveRegistrySetting("Height", F.Height, SK)
        SaveRegistrySetting("Top", F.Top, SK)
        SaveRegistrySetting("Left", F.Left, SK)
    End Sub

    ' read a Registry setting
    Private Function LoadRegistrySetting(ByVal name As String, _
                                         ByVal defaultValue As Object, _
                                         Optional ByVal subKey As String = "") As Object
        If subKey.Length Then
            ' CreateSubKey opens or creates the subkey, so even a read can create an empty key;
            ' Using closes its handle each call.
            Using K As RegistryKey = R.CreateSubKey(subKey)
                Return K.GetValue(name, defaultValue)
            End Using
        Else
            Return R.GetValue(name, defaultValue)
        End If
    End Function


    ' write a Registry setting
    Private Sub SaveRegistrySetting(ByVal name As String, _
                                    ByVal value As Object, _
                                    Optional ByVal subKey As String = "")
        If subKey.Length Then
            Using K As RegistryKey = R.CreateSubKey(subKey)
                K.SetValue(name, value)
            End Using
        Else
            R.SetValue(name, value)
        End If
    End Sub


    ''' <summary>
    ''' Field initializers run before the constructor body, so R is open before any property is
    ''' used.
    ''' </summary>
    Private R As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\GalroVia\SolutionBackup")

End Class
