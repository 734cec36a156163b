namespace RenteFen.Client.FrontView.Helper.Properties {
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class Resources {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal Resources() {
        }

        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("RenteFen.Client.FrontView.Helper.Properties.Resources", typeof(Resources).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }

        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }

        internal static string AWS {
            get {
                return ResourceManager.GetString("AWS", resourceCulture);
            }
        }
        
        internal static string DocumentType_ {
            get {
                return ResourceManager.GetString("DocumentType_", resourceCulture);
            }
        }
        
        internal static string DocumentType_3gp {
            get {
                return ResourceManager.GetString("DocumentType_3gp", resourceCulture);
            }
        }
        
        internal static string DocumentType_aac {
            get {
                return ResourceManager.GetString("DocumentType_aac", resourceCulture);
            }
        }
        
        internal static string DocumentType_amr {
            get {
                return ResourceManager.GetString("DocumentType_amr", resourceCulture);
            }
        }
        
        internal static string DocumentType_bmp {
            get {
                return ResourceManager.GetString("DocumentType_bmp", resourceCulture);
            }
        }
        
        internal static string DocumentType_doc {
            get {
                return ResourceManager.GetString("DocumentType_doc", resourceCulture);
            }
        }
        
        internal static string DocumentType_docx {
            get {
                return ResourceManager.GetString("DocumentType_docx", resourceCulture);
            }
        }
        
        internal static string DocumentType_eml {
            get {
                return ResourceManager.GetString("DocumentType_eml", resourceCulture);
            }
        }
        
        internal static string DocumentType_gif {
            get {
                return ResourceManager.GetString("DocumentType_gif", resourceCulture);
            }
        }
        
        internal static string DocumentType_jpe {
            get {
                return ResourceManager.GetString("DocumentType_jpe", resourceCulture);
            }
        }
        
        internal static string DocumentType_jpeg {
            get {
                return ResourceManager.GetString("DocumentType_jpeg", resourceCulture);
            }
        }
        
        internal static string DocumentType_jpg {
            get {
                return ResourceManager.GetString("DocumentType_jpg", resourceCulture);
            }
        }
        
        internal static string DocumentType_mcmt {
            get {
                return ResourceManager.GetString("DocumentType_mcmt", resourceCulture);
            }
        }
        
        internal static string DocumentType_mp3 {
            get {
                return ResourceManager.GetString("DocumentType_mp3", resourceCulture);
            }
        }
        
        internal static string DocumentType_mp4 {
            get {
                return ResourceManager.GetString("DocumentType_mp4", resourceCulture);
            }
        }
        
        internal static string DocumentType_msg {
            get {
                return ResourceManager.GetString("DocumentType_msg", resourceCulture);
            }
        }
        
        internal static string DocumentType_ofm {
            get {
                return ResourceManager.GetString("DocumentType_ofm", resourceCulture);
            }
        }
        
        internal static string DocumentType_ofmx {
            get {
                return ResourceManager.GetString("DocumentType_ofmx", resourceCulture);
            }
        }
        
        internal static string DocumentType_oft {
            get {
                return ResourceManager.GetString("DocumentType_oft", resourceCulture);
            }
        }
        
        internal static string DocumentType_ogg {
            get {
                return ResourceManager.GetString("DocumentType_ogg", resourceCulture);
            }
        }
        
        internal static string DocumentType_pdf {
            get {
                return ResourceManager.GetString("DocumentType_pdf", resourceCulture);
            }
        }
        
        internal static string DocumentType_png {
            get {
                return ResourceManager.GetString("DocumentType_png", resourceCulture);
            }
        }
        
        internal static string DocumentType_raw {
            get {
                return ResourceManager.GetString("DocumentType_raw", resourceCulture);
            }
        }
        
        internal static string DocumentType_rtf {
            get {
                return ResourceManager.GetString("DocumentType_rtf", resourceCulture);
            }
        }
        
        internal static string DocumentType_sms {
            get {
                return ResourceManager.GetString("DocumentType_sms", resourceCulture);
            }
        }
        
        internal static string DocumentType_tif {
            get {
                return ResourceManager.GetString("DocumentType_tif", resourceCulture);
            }
        }
        
        internal static string DocumentType_tiff {
            get {
                return ResourceManager.GetString("DocumentType_tiff", resourceCulture);
            }
        }
        
        internal static string DocumentType_txt {
            get {
                return ResourceManager.GetString("DocumentType_txt", resourceCulture);
            }
        }
        
        internal static string DocumentType_wav {
            get {
                return ResourceManager.GetString("DocumentType_wav", resourceCulture);
            }
        }
        
        internal static string DocumentType_wma {
            get {
                return ResourceManager.GetString("DocumentType_wma", resourceCulture);
            }
        }
        
        internal static string DocumentType_xls {
            get {
                return ResourceManager.GetString("DocumentType_xls", resourceCulture);
            }
        }
        
        internal static string DocumentType_xlsx {
            get {
                return ResourceManager.GetString("DocumentType_xlsx", resourceCulture);
            }
        }
        
        internal static string UploadStatus_Fail {
            get {
                return ResourceManager.GetString("UploadStatus_Fail", resourceCulture);
            }
        }
        
        internal static string UploadStatus_Success {
            get {
                return ResourceManager.GetString("UploadStatus_Success", resourceCulture);
            }
        }
    }
}
