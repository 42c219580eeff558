' The project's My.Resources: the wizard and technology images the forms show (blank placeholders,
' the pictures are not part of the sources), read from My Project/Resources.resx.
Namespace My.Resources

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager
        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("Fenrirex.MMC.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property


        Friend ReadOnly Property MMC_Wizard_Certificate() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("MMC_Wizard_Certificate", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property MMC_Wizard_Directory() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("MMC_Wizard_Directory", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property MMC_Wizard_Generic() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("MMC_Wizard_Generic", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property MMC_Wizard_Licencing() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("MMC_Wizard_Licencing", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property MMC_Wizard_YubiKey() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("MMC_Wizard_YubiKey", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PINgrid48x48() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("PINgrid48x48", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PINgrid86x86() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("PINgrid86x86", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PINpass48x48() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("PINpass48x48", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PINpass86x86() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("PINpass86x86", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PINphrase48x48() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("PINphrase48x48", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PINphrase86x86() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("PINphrase86x86", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

    End Module
End Namespace
