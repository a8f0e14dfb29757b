' Converts between relative and absolute file system paths. GetRelativePath requires both paths to
' exist, classifies each one as a directory or a file, and passes them to the shell
' PathRelativePathTo function. GetAbsolutePath resolves a path against a base using Uri.
Option Explicit On
Imports System.Text
Imports System.Runtime.InteropServices ' Contains the DllImport function

Public Class WinFunction

#Region "Private Members"

    <DllImport("shlwapi.dll", CharSet:=CharSet.Auto)> _
    Public Shared Function PathRelativePathTo(ByVal pszPath As StringBuilder, _
                    ByVal pszFrom As String, ByVal dwAttrFrom As Integer, _
                    ByVal pszTo As String, ByVal dwAttrTo As Integer) As Boolean
    End Function
#End Region

#Region "Public Methods"
    Public Shared Function GetRelativePath(ByVal aFromPath As String, ByVal aToPath As String, Optional ByVal aDefaultPath As String = Nothing) As String
        Dim lFromAttr As FileAttribute, lToAttr As FileAttribute
        ' 260 characters is the MAX_PATH buffer size that the shell function writes into.
        Dim lPath As New StringBuilder(260)
        Dim lRet As String

        If String.IsNullOrEmpty(aFromPath) Then Throw New ArgumentNullException("aFromPath")
        If String.IsNullOrEmpty(aToPath) Then Throw New ArgumentNullException("aToPath")

        Try
            ' GetAttr fails for a missing path, and that failure is rethrown as an
            ' ArgumentException naming the argument.
            lFromAttr = GetAttr(aFromPath)
            ' Reduces the attributes to only Directory or Normal, the two cases the shell function
            ' distinguishes; a read-only directory, for example, becomes Directory.
            If (lFromAttr And FileAttribute.Directory) = FileAttribute.Directory Then
                lFromAttr = FileAttribute.Directory
            Else
                lFromAttr = FileAttribute.Normal
            End If
        Catch lE As Exception
            Throw New ArgumentException("aFromPath: " & aFromPath)
        End Try
        Try
            lToAttr = GetAttr(aToPath)
            If (lToAttr And FileAttribute.Directory) = FileAttribute.Directory Then
                lToAttr = FileAttribute.Directory
            Else
                lToAttr = FileAttribute.Normal
            End If
        Catch lE As Exception
            Throw New ArgumentException("aToPath: " & aToPath)
        End Try
        If WinFunction.PathRelativePathTo(lPath, aFromPath, lFromAttr, aToPath, lToAttr) Then
            lRet = lPath.ToString()
        Else
            ' When no relative path can be built, for example between different drives, the
            ' caller's default is returned, which is Nothing if it was omitted.
            lRet = aDefaultPath
        End If
        Return lRet
    End Function

    Public Shared Function GetAbsolutePath(ByVal basePath As String, ByVal absoluteOrRelativePath As String) As String
        Dim newPath As New Uri(basePath)
        Dim convertedPath As Uri
        ' A relative path such as ../b.txt against the base C:\x\y\ resolves to C:\x\b.txt;
        ' without the trailing separator, the base's last segment is replaced instead. An
        ' unparseable path yields Nothing.
        If Not Uri.TryCreate(newPath, absoluteOrRelativePath, convertedPath) Then Return Nothing
        Return convertedPath.LocalPath
    End Function
#End Region

End Class
