Imports System.Runtime.InteropServices

Namespace Security
    ''' <summary>
    ''' Identifies this machine by the serial number of the system disk's volume.
    ''' </summary>
    Public Class FingerPrint
        ''' <summary>
        ''' CharSet.Unicode binds the wide-character form of the call, so the string arguments are
        ''' passed as UTF-16.
        ''' </summary>
        <DllImport("kernel32.dll", CharSet:=CharSet.Unicode)>
        Private Shared Function GetVolumeInformation(root As String, name As Text.StringBuilder, nameSize As Integer, ByRef serial As UInteger, ByRef maxLength As UInteger, ByRef flags As UInteger, fileSystem As Text.StringBuilder, fileSystemSize As Integer) As Boolean
        End Function

        Public Shared Function DiskId() As String
            Dim serial, maxLength, flags As UInteger
            ' GetPathRoot turns the system directory into its drive root, for example "C:\". Only
            ' the serial is wanted, so the name and file-system buffers are passed as Nothing with
            ' size 0. The Boolean result is ignored, so on failure serial stays 0.
            GetVolumeInformation(IO.Path.GetPathRoot(Environment.SystemDirectory), Nothing, 0, serial, maxLength, flags, Nothing, 0)
            ' "X8" gives eight uppercase hex digits with leading zeros, so serial 6699 (0x1A2B)
            ' becomes "00001A2B".
            Return serial.ToString("X8")
        End Function
    End Class
End Namespace
