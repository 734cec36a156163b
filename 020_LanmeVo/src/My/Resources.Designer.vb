Option Strict On
Option Explicit On

Namespace My.Resources

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("LanmeVo.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property AUSampleData() As String
            Get
                Return ResourceManager.GetString("AUSampleData", Culture)
            End Get
        End Property

        Friend ReadOnly Property UKSampleData() As String
            Get
                Return ResourceManager.GetString("UKSampleData", Culture)
            End Get
        End Property

        Friend ReadOnly Property AUSectionSummaryPrintColumns() As String
            Get
                Return ResourceManager.GetString("AUSectionSummaryPrintColumns", Culture)
            End Get
        End Property

        Friend ReadOnly Property UKSectionSummaryPrintColumns() As String
            Get
                Return ResourceManager.GetString("UKSectionSummaryPrintColumns", Culture)
            End Get
        End Property

        Friend ReadOnly Property AUFieldTranslation() As String
            Get
                Return ResourceManager.GetString("AUFieldTranslation", Culture)
            End Get
        End Property

        Friend ReadOnly Property UKFieldTranslation() As String
            Get
                Return ResourceManager.GetString("UKFieldTranslation", Culture)
            End Get
        End Property

        Friend ReadOnly Property USFieldTranslation() As String
            Get
                Return ResourceManager.GetString("USFieldTranslation", Culture)
            End Get
        End Property

        Friend ReadOnly Property DefaultTableFormatting() As String
            Get
                Return ResourceManager.GetString("DefaultTableFormatting", Culture)
            End Get
        End Property

        Friend ReadOnly Property DocVarNameItemised() As String
            Get
                Return ResourceManager.GetString("DocVarNameItemised", Culture)
            End Get
        End Property

        Friend ReadOnly Property MessageNoTables() As String
            Get
                Return ResourceManager.GetString("MessageNoTables", Culture)
            End Get
        End Property

        Friend ReadOnly Property Image_ArrowDown() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Image_ArrowDown", Culture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Image_ArrowUp() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Image_ArrowUp", Culture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Image_TableAdd() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Image_TableAdd", Culture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Image_TableEdit() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Image_TableEdit", Culture), Global.System.Drawing.Bitmap)
            End Get
        End Property

    End Module
End Namespace
