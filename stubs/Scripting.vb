' Stand-in for the Windows scripting runtime (COM library "Scripting", scrrun.dll), which can't be
' had here: only what WelnonexDirTree uses, read from System.IO.DriveInfo.
Namespace Scripting
    Public Enum DriveTypeConst
        UnknownType = 0
        Removable = 1
        Fixed = 2
        Remote = 3
        CDRom = 4
        RamDisk = 5
    End Enum

    Public Class FileSystemObject
        Public Function GetDrive(ByVal DriveSpec As String) As Drive
            Return New Drive(New System.IO.DriveInfo(DriveSpec))
        End Function
    End Class

    Public Class Drive
        Private ReadOnly info As System.IO.DriveInfo
        Friend Sub New(ByVal info As System.IO.DriveInfo)
            Me.info = info
        End Sub
        Public ReadOnly Property DriveType As DriveTypeConst
            Get
                ' System.IO.DriveType: Unknown, NoRootDirectory, Removable, Fixed, Network, CDRom, Ram.
                Return CType(Math.Max(0, CInt(info.DriveType) - 1), DriveTypeConst)
            End Get
        End Property
    End Class
End Namespace
