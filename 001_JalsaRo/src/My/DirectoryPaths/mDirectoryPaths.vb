Imports System.IO

Namespace My.DirectoryPaths

    ''' <summary>
    ''' The folders the launcher reads from and downloads to
    ''' </summary>
    Friend Module mDirectoryPaths

        ''' <summary>
        ''' ProductVariants\&lt;ElvoBexAppType&gt; beside the launcher: ProductVariant.xml, splash.png and Product.ico
        ''' </summary>
        Friend Property ProductVariant As DirectoryInfo

        ''' <summary>
        ''' %AppData%\RenmeNia Installations: the downloaded installers (the MSIs go to a sub-folder per build)
        ''' </summary>
        Friend Property Installations As DirectoryInfo

        Friend Sub Initialise()

            My.ApplicationSettings.mApplicationSettings.ProductVariantId = ReturnProductVariant(0)

            ProductVariant = New DirectoryInfo(CombinePath(CombinePath(My.Application.Info.DirectoryPath, "ProductVariants"),
                                                           My.ApplicationSettings.mApplicationSettings.ProductVariantId.ToString))

            Installations = Directory.CreateDirectory(CombinePath(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "RenmeNia Installations"))

            WriteDebugInfo(String.Format("Product Variant: {0}", ProductVariant.FullName))
            WriteDebugInfo(String.Format("Installations: {0}", Installations.FullName))

        End Sub

    End Module
End Namespace
