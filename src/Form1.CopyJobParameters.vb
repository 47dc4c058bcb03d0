' Declares two structures that pair a portable device with either one device object and output
' file and directory strings, or a list of objects and one output directory.
Option Explicit On
Imports System.Web.Script.Serialization

Imports System.Data.SQLite
Imports PortableDevices

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Public Structure paramthread
        Public device As PortableDevices.PortableDevice
        Public item As PortableDevices.PortableDeviceObject
        Public fileout As String
        Public dirout As String
    End Structure

    Public Structure paramthreadmulti
        Public device As PortableDevices.PortableDevice
        ''' <summary>
        ''' Copying this structure copies only the list reference, so every copy shares the same
        ''' list.
        ''' </summary>
        Public items As List(Of PortableDevices.PortableDeviceObject)
        Public dirout As String
    End Structure

End Class
