' Declares shared definitions for database and query settings. A structure describes a database by
' name, ADO connection string, source flags and parameter. Flag enums describe where a database
' was found and how query extents and updates are handled. The narrower extent enums reuse the
' values of elrimexQueryExtentType, so they convert to it directly.
Option Explicit On

Public Module oxModul


    Public Structure elrimexDBShortDef
        Public Property Name As String
        Public Property ADOConnection As String

        Public Property Source As elrimexDBSource
        Public Property Parameter As String

        ''' <summary>
        ''' Source is passed as an Integer and converted implicitly to elrimexDBSource; for example,
        ''' 6 gives USR Or REG.
        ''' </summary>
        Public Sub New(ByVal aName As String, ByVal aADOConnection As String, ByVal aSource As Integer, Optional ByVal aParameter As String = "")
            Name = aName
            ADOConnection = aADOConnection
            Source = aSource
            Parameter = aParameter
        End Sub

    End Structure

    ''' <summary>
    ''' Enum Class Database Source
    ''' </summary>
    Public Enum elrimexDBSource
        ''' <summary>
        ''' The values are bit flags, so combinations such as RegSys (12) are tested with And.
        ''' </summary>
        None = 0
        USR = 2
        REG = 4
        SYS = 8
        RegSys = REG Or SYS
        UsrRegSys = USR Or REG Or SYS


        Lost = 16
        LostReg = Lost Or REG
        LostSYS = Lost Or SYS

        Drop = 32
        DropLost = Drop Or Lost


    End Enum


    Public Enum elrimexQueryExtentType                    'COM import int
        ParentExtent = 0
        NotSpecified = 1
        CurrentExtent = 2
        FixedExtent = 4
        FullExtent = 8
    End Enum

    Public Enum elrimexQueryExtentType4Xtn
        CurrentExtent = elrimexQueryExtentType.CurrentExtent
        FixedExtent = elrimexQueryExtentType.FixedExtent
        FullExtent = elrimexQueryExtentType.FullExtent
    End Enum

    Public Enum elrimexQueryExtentType4DB
        ParentExtent = elrimexQueryExtentType.ParentExtent
        CurrentExtent = elrimexQueryExtentType.CurrentExtent
        FixedExtent = elrimexQueryExtentType.FixedExtent
        FullExtent = elrimexQueryExtentType.FullExtent
    End Enum

    Public Enum elrimexUpdateType As Integer                     'COM import int
        UseDefault = 1
        Normal = 2
        Extent_Active = 8
        ''' <summary>
        ''' Extent_Fixed sets both bits (8 Or 4 = 12), so it also contains Extent_Active.
        ''' </summary>
        Extent_Fixed = Extent_Active Or 4
    End Enum


    Public Enum elrimexRegDBProjectList As Integer
        Kennung = 0
        Name = 1
        Name2 = 2
        Autor = 5
        Datum = 6
    End Enum

End Module
