' Stand-in for the external ElriMex desktop program: its automation object "elrimex.ElriMexApplication", which the
' plug-in (ElriMex.ocElriMexApplication) creates and calls late-bound. Only the members the plug-in invokes, each doing
' the plain work of its arguments. Its licence names a build and a dongle but never a licensed module.
Imports System.Drawing
Imports System.IO
Imports System.Runtime.InteropServices

<ComVisible(True), ProgId("elrimex.ElriMexApplication")>
Public Class ElriMexApplication

    ''' <summary>Fixed licence text: a build line and a dongle line, no module line ("- ..."). Nothing changes it.</summary>
    Private Const mcLicenceInfo As String = "Build: S0010125" & vbCrLf & "Dongle: SI0000001"

    Private mExceptionValue As Integer
    Private mExceptionMsg As String = ""
    Private mObjectManagerVisible As Boolean
    Private mDatabase As String
    Private mSelection As New List(Of String)
    Private mSelections As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
    Private mLastMethod As Integer

#Region " Properties "
    Public ReadOnly Property LicenceInfo As String
        Get
            setResult(0)
            Return mcLicenceInfo
        End Get
    End Property
    ''' <summary>Result of the last call: 0 success, greater 0 error.</summary>
    Public ReadOnly Property ExceptionValue As Integer
        Get
            Return mExceptionValue
        End Get
    End Property
    Public ReadOnly Property ExceptionMsg As String
        Get
            Return mExceptionMsg
        End Get
    End Property
    Public WriteOnly Property ObjectManagerVisible As Boolean
        Set(value As Boolean)
            mObjectManagerVisible = value
        End Set
    End Property
#End Region

#Region " Methods "
    ''' <summary>Selects one object given as INI text ([Params] Database, ObjectType, ObjectID ...).</summary>
    Public Function SelectObject(Params As String) As Integer
        Dim aIni = readIni(Params)
        If Not aIni.ContainsKey("Params.ObjectID") Then Return setResult(1, "No ObjectID given!")
        mDatabase = getValue(aIni, "Params.Database")
        mSelection = New List(Of String) From {aIni("Params.ObjectID")}
        Return setResult(0)
    End Function
    ''' <summary>Opens the project and selects the location &lt;ProjectID&gt;&lt;LocationID 0000&gt;.</summary>
    Public Function SelectLocation(Database As String, UserName As String, Password As String, ProjectID As String, LocationID As Integer) As Integer
        If String.IsNullOrEmpty(ProjectID) Then Return setResult(1, "No project given!")
        mDatabase = Database
        mSelection = New List(Of String) From {ProjectID & LocationID.ToString("0000")}
        Return setResult(0)
    End Function
    ''' <summary>Selects the CR LF separated ObjectIDs, keeps them as RefName and runs MethodID (greater 0) on them.</summary>
    Public Function CreateObjectSelection(Database As String, UserName As String, Password As String, ObjectIDs As String, ObjectTyp As Integer, RefName As String, MethodID As Integer, MethodParams As String) As Integer
        Dim aIDs As New List(Of String)(Split(If(ObjectIDs, ""), vbCrLf))
        aIDs.RemoveAll(Function(aID) aID.Trim = "")
        If aIDs.Count = 0 Then Return setResult(1, "No objects given!")
        mDatabase = Database
        mSelection = aIDs
        If Not String.IsNullOrEmpty(RefName) Then mSelections(RefName) = aIDs
        If MethodID > 0 Then Return ExecuteMethodParams(MethodID, MethodParams)
        Return setResult(0)
    End Function
    ''' <summary>Runs a method on the current selection; MethodParams names a layout file when given.</summary>
    Public Function ExecuteMethodParams(MethodID As Integer, MethodParams As String) As Integer
        If mSelection.Count = 0 Then Return setResult(1, "Nothing selected!")
        If Not String.IsNullOrEmpty(MethodParams) AndAlso Not File.Exists(MethodParams) Then Return setResult(2, "Layout not found: " & MethodParams)
        mLastMethod = MethodID
        Return setResult(0)
    End Function
    ''' <summary>Writes a (blank) image of the location to OutFileName; one page.</summary>
    Public Function GetImage(Database As String, UserName As String, Password As String, ProjectID As String, LocationID As Integer, VersionName As String, LayoutFileName As String, OutFileName As String, ImageType As Integer, MaxResolution As Integer, Scale As Integer, Compression As Integer, PageNumber As Integer, ByRef PageCount As Integer) As Integer
        If String.IsNullOrEmpty(OutFileName) Then Return setResult(1, "No OutFileName given!")
        If Not String.IsNullOrEmpty(LayoutFileName) AndAlso Not File.Exists(LayoutFileName) Then Return setResult(2, "Layout not found: " & LayoutFileName)
        writeImage(OutFileName)
        PageCount = 1
        Return setResult(0)
    End Function
    ''' <summary>Runs the [Params] EXECUTE request (ProducePortalImage) for [Objects] ObjectID1: writes the (blank)
    ''' image to OutFileName and returns the path, or returns the image bytes. ResultType gets the result code.</summary>
    Public Function ProduceData(Params As String, ByRef ResultType As Integer) As Object
        Dim aIni = readIni(Params)
        If Not String.Equals(getValue(aIni, "Params.EXECUTE"), "ProducePortalImage", StringComparison.OrdinalIgnoreCase) Then
            ResultType = setResult(3, "Unknown EXECUTE: " & getValue(aIni, "Params.EXECUTE"))
        ElseIf getValue(aIni, "Objects.ObjectID1") = "" Then
            ResultType = setResult(1, "No ObjectID1 given!")
        Else
            ResultType = setResult(0)
            Dim aOut As String = getValue(aIni, "Params.OutFileName")
            If aOut = "" Then Return blankImage()
            writeImage(aOut)
            Return aOut
        End If
        Return mExceptionMsg
    End Function
#End Region

#Region " Helpers "
    Private Function setResult(aValue As Integer, Optional aMsg As String = "") As Integer
        mExceptionValue = aValue
        mExceptionMsg = aMsg
        Return aValue
    End Function
    ''' <summary>INI text to "Section.Key" = value (first "=" splits).</summary>
    Private Shared Function readIni(aText As String) As Dictionary(Of String, String)
        Dim aResult As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim aSection As String = ""
        For Each aLine As String In Split(Replace(If(aText, ""), vbCrLf, vbLf), vbLf)
            aLine = aLine.Trim
            If aLine.StartsWith("[") AndAlso aLine.EndsWith("]") Then
                aSection = aLine.Trim("["c, "]"c)
            ElseIf aLine.Contains("=") Then
                Dim aPos As Integer = aLine.IndexOf("="c)
                aResult(aSection & "." & aLine.Substring(0, aPos).Trim) = aLine.Substring(aPos + 1).Trim
            End If
        Next
        Return aResult
    End Function
    Private Shared Function getValue(aIni As Dictionary(Of String, String), aKey As String) As String
        Dim aValue As String = ""
        aIni.TryGetValue(aKey, aValue)
        Return aValue
    End Function
    Private Shared Function blankImage() As Byte()
        Using aBmp As New Bitmap(64, 64), aMs As New MemoryStream
            Using aGr As Graphics = Graphics.FromImage(aBmp)
                aGr.Clear(Color.White)
            End Using
            aBmp.Save(aMs, Imaging.ImageFormat.Png)
            Return aMs.ToArray
        End Using
    End Function
    Private Shared Sub writeImage(aFileName As String)
        Dim aDir As String = Path.GetDirectoryName(Path.GetFullPath(aFileName))
        Directory.CreateDirectory(aDir)
        File.WriteAllBytes(aFileName, blankImage())
    End Sub
#End Region

End Class
