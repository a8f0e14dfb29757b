''' <summary>
''' A location or measurement type read from ELRIMEX_SYS_LOCTYPES / _SYS_INVTYPES. Identity is
''' Kind and Desc, so a type read again from the database equals the stored one.
''' </summary>
Friend Class ElriMexGenType
    Implements IEquatable(Of ElriMexGenType)

    Private _Kind As ElriMexGenTypeEnum
    Private _Desc As String
    Private _Name As String
    Private _Opt As String

    ''' <summary>
    ''' The values come straight from the reader; DBNull becomes "".
    ''' </summary>
    Public Sub New(ByVal aKind As ElriMexGenTypeEnum, ByVal aDesc As Object, ByVal aName As Object, ByVal aOpt As Object)
        _Kind = aKind
        _Desc = If(IsDBNull(aDesc), "", CStr(aDesc))
        _Name = If(IsDBNull(aName), "", CStr(aName))
        _Opt = If(IsDBNull(aOpt), "", CStr(aOpt))
    End Sub

    Public Overloads Function Equals(ByVal other As ElriMexGenType) As Boolean Implements IEquatable(Of ElriMexGenType).Equals
        Return other IsNot Nothing AndAlso _Kind = other._Kind AndAlso _Desc = other._Desc
    End Function

    ''' <summary>
    ''' Takes name and options of an equal type.
    ''' </summary>
    Public Sub overwrite(ByVal aFrom As ElriMexGenType)
        _Name = aFrom._Name
        _Opt = aFrom._Opt
    End Sub
End Class
