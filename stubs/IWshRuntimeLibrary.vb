' Stand-in for the Windows Script Host COM library (IWshRuntimeLibrary), which has no
' COM server off Windows. Only the members that SetupApplication calls: a shortcut is
' saved as a plain text file holding its target, arguments, icon and description.
Imports System.IO

Namespace Global.IWshRuntimeLibrary

    Public Interface IWshShortcut
        Property TargetPath As String
        Property Description As String
        Property IconLocation As String
        Property Arguments As String
        Sub Save()
    End Interface

    Public Class WshShellClass
        Public Function CreateShortcut(ByVal iPathLink As String) As Object
            Return New WshShortcut(iPathLink)
        End Function
    End Class

    Friend Class WshShortcut : Implements IWshShortcut
        Private ReadOnly cPathLink As String

        Public Sub New(ByVal iPathLink As String)
            cPathLink = iPathLink
        End Sub

        Public Property TargetPath As String Implements IWshShortcut.TargetPath
        Public Property Description As String Implements IWshShortcut.Description
        Public Property IconLocation As String Implements IWshShortcut.IconLocation
        Public Property Arguments As String Implements IWshShortcut.Arguments

        Public Sub Save() Implements IWshShortcut.Save
            File.WriteAllLines(cPathLink, New String() {TargetPath & " " & Arguments, IconLocation, Description})
        End Sub
    End Class

End Namespace
