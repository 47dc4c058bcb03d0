' Stand-in for the Windows Portable Devices (MTP) classes that Form1 calls; the real ones are
' Windows COM. The instrument is the folder device/ beside the running program, and no such folder means
' no instrument. Its contents hold one storage folder whose files are device/storage/sdcard0.

Public Class PortableDeviceCollection
    Inherits ObjectModel.Collection(Of PortableDevice)

    Public Sub Refresh()
        Clear()
        Dim programFolder As String = Path.GetDirectoryName(Path.GetFullPath(Environment.GetCommandLineArgs()(0)))
        Dim root As String = Path.Combine(programFolder, "device")
        If Directory.Exists(root) Then Add(New PortableDevice(root))
    End Sub
End Class

Public Class PortableDevice
    Private ReadOnly root As String

    Public Sub New(root As String)
        Me.root = root
    End Sub

    ''' <summary>
    ''' The name is fixed in this stub rather than read from the device, as the Windows Portable
    ''' Devices class does.
    ''' </summary>
    Public ReadOnly Property FriendlyName As String = "Surface Analyst"

    ''' <summary>
    ''' Connecting does nothing in this stub, whereas the Windows Portable Devices class opens a
    ''' session with the device before its contents can be read.
    ''' </summary>
    Public Sub Connect()
    End Sub

    Public Sub Disconnect()
    End Sub

    Public Function GetContents() As PortableDeviceFolder
        Dim contents As New PortableDeviceFolder(root, "Surface Analyst")
        contents.Files.Add(ReadFolder(Path.Combine(root, "storage", "sdcard0"), "Internal storage"))
        Return contents
    End Function

    Private Function ReadFolder(folderPath As String, name As String) As PortableDeviceFolder
        Dim folder As New PortableDeviceFolder(folderPath, name)
        If Directory.Exists(folderPath) Then
            For Each child As String In Directory.GetDirectories(folderPath)
                folder.Files.Add(ReadFolder(child, Path.GetFileName(child)))
            Next
            For Each child As String In Directory.GetFiles(folderPath).OrderBy(Function(file) file, StringComparer.Ordinal)
                folder.Files.Add(New PortableDeviceFile(child))
            Next
        End If
        Return folder
    End Function

    ' saveToPath is a Windows folder path; the copy keeps the file's name.
    Public Sub DownloadFile(file As PortableDeviceFile, saveToPath As String)
        Dim folder As String = saveToPath.Replace("\"c, Path.DirectorySeparatorChar)
        IO.File.Copy(file.Id, Path.Combine(folder, file.filename), True)
    End Sub

    Public Sub DeleteFile(file As PortableDeviceFile)
        IO.File.Delete(file.Id)
    End Sub
End Class

Public Class PortableDeviceObject
    Public Sub New(id As String, name As String)
        Me.Id = id
        Me.Name = name
    End Sub

    Public ReadOnly Property Id As String
    Public ReadOnly Property Name As String
End Class

Public Class PortableDeviceFolder
    Inherits PortableDeviceObject

    Public Sub New(id As String, name As String)
        MyBase.New(id, name)
    End Sub

    Public ReadOnly Property Files As New List(Of PortableDeviceObject)
End Class

Public Class PortableDeviceFile
    Inherits PortableDeviceObject

    Public Sub New(id As String)
        MyBase.New(id, Path.GetFileName(id))
    End Sub

    Public ReadOnly Property filename As String
        Get
            Return Name
        End Get
    End Property

    Public ReadOnly Property size As Long
        Get
            Return New FileInfo(Id).Length
        End Get
    End Property
End Class
