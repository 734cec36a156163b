Imports System.IO

Namespace My.FilePaths

    ''' <summary>
    ''' The files the launcher reads and downloads
    ''' </summary>
    Friend Module mFilePaths

        Friend ReadOnly Property ProductVariantXML As FileInfo
            Get
                Return New FileInfo(CombinePath(DirectoryPaths.mDirectoryPaths.ProductVariant.FullName, "ProductVariant.xml"))
            End Get
        End Property

        Friend ReadOnly Property ProductSplashScreen As FileInfo
            Get
                Return New FileInfo(CombinePath(DirectoryPaths.mDirectoryPaths.ProductVariant.FullName, "splash.png"))
            End Get
        End Property

        Friend ReadOnly Property ProductIcon As FileInfo
            Get
                Return New FileInfo(CombinePath(DirectoryPaths.mDirectoryPaths.ProductVariant.FullName, "Product.ico"))
            End Get
        End Property

        ''' <summary>
        ''' The update installer named on the command line, in the folder (or on the web site) it was named in
        ''' </summary>
        Friend ReadOnly Property UpdateInstallationPackageWeb As Uri
            Get
                Return New Uri(MakeFolderFormat(ApplicationSettings.mApplicationSettings.UpdateURL), ApplicationSettings.mApplicationSettings.UpdateInstallerFilename)
            End Get
        End Property

        ''' <summary>
        ''' Where the downloaded update installer is kept and started from
        ''' </summary>
        Friend ReadOnly Property UpdateInstallationPackageLocal As FileInfo
            Get
                Return New FileInfo(CombinePath(DirectoryPaths.mDirectoryPaths.Installations.FullName, ApplicationSettings.mApplicationSettings.UpdateInstallerFilename))
            End Get
        End Property

    End Module
End Namespace
