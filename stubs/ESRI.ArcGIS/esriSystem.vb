' Stand-in for the host's ArcObjects library (ESRI.ArcGIS.esriSystem): UIDs, property sets, IClone,
' IPersistStream and the in-memory blob stream the property sets are saved into.
Imports System.IO

Namespace ESRI.ArcGIS.esriSystem

    Public Enum esriExtensionState
        esriESEnabled = 1
        esriESDisabled = 2
        esriESUnavailable = 4
    End Enum

#Region "UID"
    Public Interface IUID
        ''' <summary>"{guid}" or a ProgID string.</summary>
        Property Value As Object
        Property SubType As Integer
    End Interface

    Public Class UID
        Implements IUID
        Public Property Value As Object Implements IUID.Value
        Public Property SubType As Integer Implements IUID.SubType
    End Class

    Public Class UIDClass
        Inherits UID
    End Class
#End Region

#Region "IClone, IPersistStream, IStream"
    Public Interface IClone
        Function Clone() As IClone
        Sub Assign(src As IClone)
        Function IsEqual(other As IClone) As Boolean
        Function IsIdentical(other As IClone) As Boolean
    End Interface

    Public Interface IPersistStream
        Sub Load(pstm As IStream)
        Sub Save(pstm As IStream, fClearDirty As Integer)
    End Interface

    ''' <summary>Byte stream; reads and writes go at the current position, which they advance.</summary>
    Public Interface IStream
        Sub RemoteRead(pv As Byte(), cb As UInteger, ByRef pcbRead As UInteger)
        Sub RemoteWrite(pv As Byte(), cb As UInteger, ByRef pcbWritten As UInteger)
        ''' <summary>dwOrigin: 0 begin, 1 current, 2 end.</summary>
        Sub RemoteSeek(dlibMove As Long, dwOrigin As UInteger, ByRef plibNewPosition As ULong)
    End Interface

    Public Interface IBlobStream
        Inherits IStream
        Property Size As UInteger
        Sub SaveToFile(path As String)
        Sub LoadFromFile(path As String)
    End Interface

    Public Interface IMemoryBlobStream
        Inherits IBlobStream
    End Interface

    Public Class MemoryBlobStreamClass
        Implements IMemoryBlobStream
        Private ReadOnly mData As New MemoryStream

        Public Sub RemoteRead(pv As Byte(), cb As UInteger, ByRef pcbRead As UInteger) Implements IStream.RemoteRead
            pcbRead = CUInt(mData.Read(pv, 0, CInt(cb)))
        End Sub

        Public Sub RemoteWrite(pv As Byte(), cb As UInteger, ByRef pcbWritten As UInteger) Implements IStream.RemoteWrite
            mData.Write(pv, 0, CInt(cb))
            pcbWritten = cb
        End Sub

        Public Sub RemoteSeek(dlibMove As Long, dwOrigin As UInteger, ByRef plibNewPosition As ULong) Implements IStream.RemoteSeek
            plibNewPosition = CULng(mData.Seek(dlibMove, CType(dwOrigin, SeekOrigin)))
        End Sub

        Public Property Size As UInteger Implements IBlobStream.Size
            Get
                Return CUInt(mData.Length)
            End Get
            Set(value As UInteger)
                mData.SetLength(value)
            End Set
        End Property

        ''' <summary>Writes the whole content; the position stays.</summary>
        Public Sub SaveToFile(path As String) Implements IBlobStream.SaveToFile
            File.WriteAllBytes(path, mData.ToArray())
        End Sub

        ''' <summary>Replaces the content with the file's bytes and rewinds.</summary>
        Public Sub LoadFromFile(path As String) Implements IBlobStream.LoadFromFile
            Dim aBytes As Byte() = File.ReadAllBytes(path)
            mData.SetLength(0)
            mData.Write(aBytes, 0, aBytes.Length)
            mData.Position = 0
        End Sub
    End Class

    ''' <summary>
    ''' Length-prefixed blocks on an IStream, so several objects can follow each other in one
    ''' stream and each Load reads exactly what its Save wrote.
    ''' </summary>
    Friend Module StreamBlock
        Friend Sub WriteBlock(pstm As IStream, aData As Byte())
            Dim n As UInteger
            pstm.RemoteWrite(BitConverter.GetBytes(aData.Length), 4, n)
            pstm.RemoteWrite(aData, CUInt(aData.Length), n)
        End Sub

        Friend Function ReadBlock(pstm As IStream) As Byte()
            Dim aLen As Byte() = ReadExact(pstm, 4)
            Return ReadExact(pstm, BitConverter.ToInt32(aLen, 0))
        End Function

        Private Function ReadExact(pstm As IStream, aCount As Integer) As Byte()
            Dim aBuf(aCount - 1) As Byte
            Dim aRead As UInteger
            If aCount > 0 Then pstm.RemoteRead(aBuf, CUInt(aCount), aRead)
            If aCount > 0 AndAlso aRead <> aCount Then Throw New EndOfStreamException("Stream ended before the object was read")
            Return aBuf
        End Function

        ''' <summary>Saves an IPersistStream object into bytes.</summary>
        Friend Function SaveToBytes(aObj As IPersistStream) As Byte()
            Dim aStrm As New MemoryBlobStreamClass
            aObj.Save(aStrm, 0)
            Dim aBytes(CInt(aStrm.Size) - 1) As Byte, n As UInteger, p As ULong
            aStrm.RemoteSeek(0, 0, p)
            aStrm.RemoteRead(aBytes, aStrm.Size, n)
            Return aBytes
        End Function

        Friend Sub LoadFromBytes(aObj As IPersistStream, aBytes As Byte())
            Dim aStrm As New MemoryBlobStreamClass, n As UInteger, p As ULong
            aStrm.RemoteWrite(aBytes, CUInt(aBytes.Length), n)
            aStrm.RemoteSeek(0, 0, p)
            aObj.Load(aStrm)
        End Sub
    End Module
#End Region

#Region "PropertySet"
    Public Interface IPropertySet
        ReadOnly Property Count As Integer
        ''' <summary>Throws when no property of that name (case-insensitive) exists.</summary>
        Function GetProperty(Name As String) As Object
        Sub SetProperty(Name As String, Value As Object)
        Sub SetProperties(names As Object, values As Object)
        ''' <summary>names receives a String(), values an Object(), in the order first set.</summary>
        Sub GetAllProperties(ByRef names As Object, ByRef values As Object)
        Sub RemoveProperty(Name As String)
    End Interface

    Public Interface IPropertySet2
        Inherits IPropertySet
    End Interface

    Public Class PropertySet
        Implements IPropertySet2, IPersistStream, IClone

        Private ReadOnly mNames As New List(Of String)
        Private ReadOnly mValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public ReadOnly Property Count As Integer Implements IPropertySet.Count
            Get
                Return mNames.Count
            End Get
        End Property

        Public Function GetProperty(Name As String) As Object Implements IPropertySet.GetProperty
            Dim aValue As Object = Nothing
            If Name Is Nothing OrElse Not mValues.TryGetValue(Name, aValue) Then
                Throw New ArgumentException("Property '" & Name & "' not found in the property set")
            End If
            Return aValue
        End Function

        Public Sub SetProperty(Name As String, Value As Object) Implements IPropertySet.SetProperty
            If Name Is Nothing Then Throw New ArgumentNullException(NameOf(Name))
            If Not mValues.ContainsKey(Name) Then mNames.Add(Name)
            mValues(Name) = Value
        End Sub

        Public Sub SetProperties(names As Object, values As Object) Implements IPropertySet.SetProperties
            Dim aNames As IList = CType(names, IList), aValues As IList = CType(values, IList)
            For i As Integer = 0 To aNames.Count - 1
                SetProperty(CStr(aNames(i)), aValues(i))
            Next
        End Sub

        Public Sub GetAllProperties(ByRef names As Object, ByRef values As Object) Implements IPropertySet.GetAllProperties
            names = mNames.ToArray()
            values = mNames.Select(Function(n) mValues(n)).ToArray()
        End Sub

        Public Sub RemoveProperty(Name As String) Implements IPropertySet.RemoveProperty
            If Name Is Nothing OrElse Not mValues.Remove(Name) Then Throw New ArgumentException("Property '" & Name & "' not found in the property set")
            mNames.RemoveAll(Function(n) String.Equals(n, Name, StringComparison.OrdinalIgnoreCase))
        End Sub

#Region "IPersistStream"
        Private Enum ValueTag As Byte
            Null
            DBNull
            [String]
            [Boolean]
            [Byte]
            [Short]
            [Integer]
            [Long]
            [UShort]
            [UInteger]
            [ULong]
            [Single]
            [Double]
            [Decimal]
            [Date]
            [Char]
            Persistable
        End Enum

        ''' <summary>
        ''' Writes one block: count, then name and tagged value per property. Enums go as their
        ''' number; nested property sets, spatial references and any other IPersistStream object
        ''' go as type name and their own saved bytes.
        ''' </summary>
        Public Sub Save(pstm As IStream, fClearDirty As Integer) Implements IPersistStream.Save
            ' The bytes follow this stub's own layout: a length-prefixed block of a count, names
            ' and tagged values, with nested objects found again by .NET type name. This is not
            ' the ArcObjects persistence format, so a stream saved by ArcObjects cannot be loaded
            ' here, and one saved here cannot be loaded by ArcObjects.
            Using aMem As New MemoryStream, w As New BinaryWriter(aMem)
                w.Write(mNames.Count)
                For Each aName As String In mNames
                    w.Write(aName)
                    WriteValue(w, mValues(aName))
                Next
                w.Flush()
                WriteBlock(pstm, aMem.ToArray())
            End Using
        End Sub

        Public Sub Load(pstm As IStream) Implements IPersistStream.Load
            Using r As New BinaryReader(New MemoryStream(ReadBlock(pstm)))
                mNames.Clear() : mValues.Clear()
                For i As Integer = 1 To r.ReadInt32()
                    Dim aName As String = r.ReadString()
                    SetProperty(aName, ReadValue(r))
                Next
            End Using
        End Sub

        Private Shared Sub WriteValue(w As BinaryWriter, aValue As Object)
            If aValue IsNot Nothing AndAlso aValue.GetType().IsEnum Then
                aValue = Convert.ChangeType(aValue, [Enum].GetUnderlyingType(aValue.GetType()))
            End If
            Select Case True
                Case aValue Is Nothing : w.Write(CByte(ValueTag.Null))
                Case TypeOf aValue Is DBNull : w.Write(CByte(ValueTag.DBNull))
                Case TypeOf aValue Is String : w.Write(CByte(ValueTag.String)) : w.Write(CStr(aValue))
                Case TypeOf aValue Is Boolean : w.Write(CByte(ValueTag.Boolean)) : w.Write(CBool(aValue))
                Case TypeOf aValue Is Byte : w.Write(CByte(ValueTag.Byte)) : w.Write(CByte(aValue))
                Case TypeOf aValue Is Short : w.Write(CByte(ValueTag.Short)) : w.Write(CShort(aValue))
                Case TypeOf aValue Is Integer : w.Write(CByte(ValueTag.Integer)) : w.Write(CInt(aValue))
                Case TypeOf aValue Is Long : w.Write(CByte(ValueTag.Long)) : w.Write(CLng(aValue))
                Case TypeOf aValue Is UShort : w.Write(CByte(ValueTag.UShort)) : w.Write(CUShort(aValue))
                Case TypeOf aValue Is UInteger : w.Write(CByte(ValueTag.UInteger)) : w.Write(CUInt(aValue))
                Case TypeOf aValue Is ULong : w.Write(CByte(ValueTag.ULong)) : w.Write(CULng(aValue))
                Case TypeOf aValue Is Single : w.Write(CByte(ValueTag.Single)) : w.Write(CSng(aValue))
                Case TypeOf aValue Is Double : w.Write(CByte(ValueTag.Double)) : w.Write(CDbl(aValue))
                Case TypeOf aValue Is Decimal : w.Write(CByte(ValueTag.Decimal)) : w.Write(CDec(aValue))
                Case TypeOf aValue Is Date : w.Write(CByte(ValueTag.Date)) : w.Write(CDate(aValue).ToBinary())
                Case TypeOf aValue Is Char : w.Write(CByte(ValueTag.Char)) : w.Write(CChar(aValue))
                Case TypeOf aValue Is IPersistStream
                    Dim aType As Type = aValue.GetType()
                    Dim aBytes As Byte() = SaveToBytes(CType(aValue, IPersistStream))
                    w.Write(CByte(ValueTag.Persistable))
                    w.Write(If(aType.Assembly Is GetType(PropertySet).Assembly, aType.FullName, aType.AssemblyQualifiedName))
                    w.Write(aBytes.Length) : w.Write(aBytes)
                Case Else
                    Throw New NotSupportedException("A property set cannot save a value of type " & aValue.GetType().FullName)
            End Select
        End Sub

        Private Shared Function ReadValue(r As BinaryReader) As Object
            Select Case CType(r.ReadByte(), ValueTag)
                Case ValueTag.Null : Return Nothing
                Case ValueTag.DBNull : Return DBNull.Value
                Case ValueTag.String : Return r.ReadString()
                Case ValueTag.Boolean : Return r.ReadBoolean()
                Case ValueTag.Byte : Return r.ReadByte()
                Case ValueTag.Short : Return r.ReadInt16()
                Case ValueTag.Integer : Return r.ReadInt32()
                Case ValueTag.Long : Return r.ReadInt64()
                Case ValueTag.UShort : Return r.ReadUInt16()
                Case ValueTag.UInteger : Return r.ReadUInt32()
                Case ValueTag.ULong : Return r.ReadUInt64()
                Case ValueTag.Single : Return r.ReadSingle()
                Case ValueTag.Double : Return r.ReadDouble()
                Case ValueTag.Decimal : Return r.ReadDecimal()
                Case ValueTag.Date : Return Date.FromBinary(r.ReadInt64())
                Case ValueTag.Char : Return r.ReadChar()
                Case ValueTag.Persistable
                    Dim aTypeName As String = r.ReadString()
                    Dim aType As Type = If(GetType(PropertySet).Assembly.GetType(aTypeName, False), Type.GetType(aTypeName, True))
                    Dim aObj As IPersistStream = CType(Activator.CreateInstance(aType), IPersistStream)
                    LoadFromBytes(aObj, r.ReadBytes(r.ReadInt32()))
                    Return aObj
                Case Else
                    Throw New InvalidDataException("Unknown value in the saved property set")
            End Select
        End Function
#End Region

#Region "IClone"
        Public Function Clone() As IClone Implements IClone.Clone
            Dim aNew As IClone = CType(Activator.CreateInstance(Me.GetType()), IClone)
            aNew.Assign(Me)
            Return aNew
        End Function

        ''' <summary>Copies the names and values; values that are IClone are cloned.</summary>
        Public Sub Assign(src As IClone) Implements IClone.Assign
            Dim aSrc As PropertySet = CType(src, PropertySet)
            mNames.Clear() : mValues.Clear()
            For Each aName As String In aSrc.mNames
                Dim aValue As Object = aSrc.mValues(aName)
                SetProperty(aName, If(TypeOf aValue Is IClone, CType(aValue, IClone).Clone(), aValue))
            Next
        End Sub

        ''' <summary>Same names (any order) with equal values; IClone values compare by IsEqual.</summary>
        Public Function IsEqual(other As IClone) As Boolean Implements IClone.IsEqual
            Dim aOther As PropertySet = TryCast(other, PropertySet)
            If aOther Is Nothing OrElse aOther.Count <> Count Then Return False
            For Each aName As String In mNames
                Dim v2 As Object = Nothing
                If Not aOther.mValues.TryGetValue(aName, v2) Then Return False
                Dim v1 As Object = mValues(aName)
                If TypeOf v1 Is IClone AndAlso TypeOf v2 Is IClone Then
                    If Not CType(v1, IClone).IsEqual(CType(v2, IClone)) Then Return False
                ElseIf Not Object.Equals(v1, v2) Then
                    Return False
                End If
            Next
            Return True
        End Function

        Public Function IsIdentical(other As IClone) As Boolean Implements IClone.IsIdentical
            Return other Is Me
        End Function
#End Region
    End Class

    Public Class PropertySetClass
        Inherits PropertySet
    End Class
#End Region

End Namespace
