Option Explicit On

Imports System
Imports System.Data.SqlClient

Imports System.Xml.Serialization

Imports System.Drawing
Imports System.Windows.Forms
Imports ADODB

#Region "ElriMex COM Enumeration"

''' <summary>
''' Enumeration for Image Indexes. You also need these list to find the comctl32.dll 
''' using depends.exe and modify the SortOrder consts. If you change or add some consts, 
''' this procedure is neccessary. Its only for working the Image Indexing with 
''' Visual Basic well.
''' 
''' By definition the first enum will be zero, so you do not have to set a value.
''' Example: CommonNew = 0 equals CommonNew
''' </summary>
Friend Enum ImgElriMex_16

    ''' <summary>
    ''' Members take consecutive values from 0, so each must stay in the same order as the
    ''' images in the 16x16 image list.
    ''' </summary>
    CommonNew           '16x16 Image Index: 0
    CommonEdit          '16x16 Image Index: 1
    CommonOpen          '16x16 Image Index: 2
    CommonUpdate        '16x16 Image Index: 3
    CommonRemove        '16x16 Image Index: 4
    CommonRename        '16x16 Image Index: 5

    Databases           '16x16 Image Index: 6
    Database            '16x16 Image Index: 7
    DatabaseAdd         '16x16 Image Index: 8
    DatabaseOpen        '16x16 Image Index: 9
    DatabaseExclamation '16x16 Image Index: 10

    ElriMex              '16x16 Image Index: 11

    Project             '16x16 Image Index: 12
    ProjectOpen         '16x16 Image Index: 13
    ProjectExclamation  '16x16 Image Index: 14

    ObjectClass         '16x16 Image Index: 15
    Objects             '16x16 Image Index: 16
    MPointClass         '16x16 Image Index: 17
    MPoints             '16x16 Image Index: 18
    MXDFile             '16x16 Image Index: 19

    Query               '16x16 Image Index: 20
    QueryExclamation    '16x16 Image Index: 21
    QueryGLQ            '16x16 Image Index: 22
    QueryGLQ_Exclamation     '16x16 Image Index: 23
    QuerySQL            '16x16 Image Index: 24
    QueryLyr            '16x16 Image Index: 25
    QueryLyrUpdate      '16x16 Image Index: 26

    QueryExtentCurrent  '16x16 Image Index: 27
    QueryExtentFixed    '16x16 Image Index: 28
    QueryExtentFull     '16x16 Image Index: 29

    QueryMinScale       '16x16 Image Index: 30
    QueryMinScaleClear  '16x16 Image Index: 31
    QueryMinScaleZoom   '16x16 Image Index: 32

    QueryLock           '16x16 Image Index: 33

    Group               '16x16 Image Index: 34
    GroupLock           '16x16 Image Index: 35

    ''' <summary>
    ''' xCount equals the number of members before it, 36, and serves only as a count.
    ''' </summary>
    xCount 'Please do not use this value instanciated.

End Enum


#End Region

#Region "Class Enum"


''' <summary>
''' Enum values of different COM Tools
''' </summary>
Public Enum enumComToolType
    ''' <summary>
    ''' Values act as bit flags, with 1, 2, 4 and 8 as single bits combined by Or.
    ''' </summary>
    Unknown = 0
    JumpRequired = 1
    GloRequired = 2
    ''' <summary>
    ''' JumpHotlink is 5, the JumpRequired bit plus the ToolHotlink bit.
    ''' </summary>
    JumpHotlink = JumpRequired Or ToolHotlink
    ToolHotlink = 4
    ToolSelection = 8
End Enum

''' <summary>
''' Enumerates different comparison results for class CODinGeoMesh
''' </summary>
Friend Enum ElriMexDatabaseComparison
    ''' <summary>
    ''' These are plain codes, not flags, and each of 0 to 4 stands for one result.
    ''' </summary>
    Different = 0
    SameObjects = 1                 'Database has same objects ' there is more than one object, but they are similar and placed on the same position
    ObjA_DuplicateFavorit = 2       'Database A has duplicated objects, but Database B is better                                   (2a --> simplify ObjectA)
    ObjB_DuplicateFavorit = 3       'Database B has duplicated objects, but Database A is better                                   (2b --> simplify ObjectB)
    Duplicates = 4                  'Database A and B have duplicated objects
End Enum


Friend Enum ElriMexGenTypeEnum
    ''' <summary>
    ''' Explicit values keep the numbers fixed even if members are reordered.
    ''' </summary>
    InvType = 0
    LocType = 1
    DatType = 2
End Enum

'''<summary>Define the states of a document for goxptCMDPanTool</summary>
Friend Enum goxtnDocState
    ''' <summary>
    ''' Values run implicitly from 0 to 4 in declaration order, so reordering changes their
    ''' numbers.
    ''' </summary>
    goxtnDSNull
    goxtnDSOnLoad
    goxtnDSLoaded
    goxtnDSOnOpen
    goxtnDSOpened
End Enum


#End Region
