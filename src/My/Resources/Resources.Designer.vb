Option Strict On
Option Explicit On

Imports System

Namespace My.Resources

    '''<summary>
    '''  Eine stark typisierte Ressourcenklasse zum Suchen von Bildern. Die Bilder liegen als
    '''  Bytes (PNG) in "ArcMapClassElriMex.Resources"; jedes Lesen liefert ein neues Bitmap.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''  Gibt die zwischengespeicherte ResourceManager-Instanz zurück, die von dieser Klasse verwendet wird.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("ArcMapClassElriMex.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Private Function GetBitmap(ByVal aName As String) As Global.System.Drawing.Bitmap
            Dim aBytes() As Byte = CType(ResourceManager.GetObject(aName, resourceCulture), Byte())
            Return New Global.System.Drawing.Bitmap(New Global.System.IO.MemoryStream(aBytes))
        End Function

        Friend ReadOnly Property cmdComToolSelection_16() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap("cmdComToolSelection_16")
            End Get
        End Property

        Friend ReadOnly Property cmdComToolLayout_16() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap("cmdComToolLayout_16")
            End Get
        End Property

        Friend ReadOnly Property cmdComToolHotlink_16() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap("cmdComToolHotlink_16")
            End Get
        End Property

        Friend ReadOnly Property cmdXtnConf_16() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap("cmdXtnConf_16")
            End Get
        End Property

        Friend ReadOnly Property cmdXtnSupport_16() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap("cmdXtnSupport_16")
            End Get
        End Property

        Friend ReadOnly Property ElriMexCommand_16() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap("ElriMexCommand_16")
            End Get
        End Property

        Friend ReadOnly Property ElriMexXtnStandardConnection() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap("ElriMexXtnStandardConnection")
            End Get
        End Property

        Friend ReadOnly Property ElriMexXtnStandardConnectionBroken() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap("ElriMexXtnStandardConnectionBroken")
            End Get
        End Property

        Friend ReadOnly Property GenericOpen_16() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap("GenericOpen_16")
            End Get
        End Property

        Friend ReadOnly Property GenericSave_16() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap("GenericSave_16")
            End Get
        End Property

        Friend ReadOnly Property QueryExtentCurrent_16() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap("QueryExtentCurrent_16")
            End Get
        End Property

        Friend ReadOnly Property QueryMinScale_16() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap("QueryMinScale_16")
            End Get
        End Property

        Friend ReadOnly Property QueryMinScaleClear_16() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap("QueryMinScaleClear_16")
            End Get
        End Property

        Friend ReadOnly Property QueryMinScaleZoom_16() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap("QueryMinScaleZoom_16")
            End Get
        End Property

        Friend ReadOnly Property ImgElriMex_16() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap("ImgElriMex_16")
            End Get
        End Property

        '''<summary>
        '''  Neue ImageList mit den 36 Bildern (16x16) aus ImgElriMex_16, Index wie Enum ImgElriMex_16.
        '''</summary>
        Friend Function ImgElriMex_16List() As Global.System.Windows.Forms.ImageList
            Dim aList As New Global.System.Windows.Forms.ImageList
            aList.ColorDepth = Global.System.Windows.Forms.ColorDepth.Depth32Bit
            aList.ImageSize = New Global.System.Drawing.Size(16, 16)
            aList.Images.AddStrip(ImgElriMex_16)
            Return aList
        End Function
    End Module
End Namespace
