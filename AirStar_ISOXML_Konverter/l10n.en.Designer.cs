namespace AirStar_ISOXML_Konverter {
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class l10n_en {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal l10n_en() {
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("AirStar_ISOXML_Konverter.l10n_en", typeof(l10n_en).Assembly);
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
        
        internal static string A2iSourceFilters {
            get {
                return ResourceManager.GetString("A2iSourceFilters", resourceCulture);
            }
        }
        
        internal static string A2iTargetFilters {
            get {
                return ResourceManager.GetString("A2iTargetFilters", resourceCulture);
            }
        }
        
        internal static string ContinueAndWriteTemTo_1 {
            get {
                return ResourceManager.GetString("ContinueAndWriteTemTo_1", resourceCulture);
            }
        }
        
        internal static string ConversionDidFail {
            get {
                return ResourceManager.GetString("ConversionDidFail", resourceCulture);
            }
        }
        
        internal static string ConversionWithoutOutcome {
            get {
                return ResourceManager.GetString("ConversionWithoutOutcome", resourceCulture);
            }
        }
        
        internal static string CopyUuidToClipboard {
            get {
                return ResourceManager.GetString("CopyUuidToClipboard", resourceCulture);
            }
        }
        
        internal static string DoYouReallyWantToWriteTemTo_1 {
            get {
                return ResourceManager.GetString("DoYouReallyWantToWriteTemTo_1", resourceCulture);
            }
        }
        
        internal static string EnsureIsoxmlSourceWithTasks {
            get {
                return ResourceManager.GetString("EnsureIsoxmlSourceWithTasks", resourceCulture);
            }
        }
        
        internal static string ExistingFilesWillBeDeleted_3 {
            get {
                return ResourceManager.GetString("ExistingFilesWillBeDeleted_3", resourceCulture);
            }
        }
        
        internal static string FailedToCopyTemFilesToFolder_1 {
            get {
                return ResourceManager.GetString("FailedToCopyTemFilesToFolder_1", resourceCulture);
            }
        }
        
        internal static string FileSelectionText_2 {
            get {
                return ResourceManager.GetString("FileSelectionText_2", resourceCulture);
            }
        }
        
        internal static string FileSelectionText2_2 {
            get {
                return ResourceManager.GetString("FileSelectionText2_2", resourceCulture);
            }
        }
        
        internal static string GpsPilotImportCapabilities {
            get {
                return ResourceManager.GetString("GpsPilotImportCapabilities", resourceCulture);
            }
        }
        
        internal static string GpsPilotImportCapabilities_1x {
            get {
                return ResourceManager.GetString("GpsPilotImportCapabilities_1x", resourceCulture);
            }
        }
        
        internal static string I2aSourceFilters {
            get {
                return ResourceManager.GetString("I2aSourceFilters", resourceCulture);
            }
        }
        
        internal static string InvalidFileSelection {
            get {
                return ResourceManager.GetString("InvalidFileSelection", resourceCulture);
            }
        }
        
        internal static string InvalidSourceFile {
            get {
                return ResourceManager.GetString("InvalidSourceFile", resourceCulture);
            }
        }
        
        internal static string InvalidTargetFile {
            get {
                return ResourceManager.GetString("InvalidTargetFile", resourceCulture);
            }
        }
        
        internal static string InvalidTargetFolder {
            get {
                return ResourceManager.GetString("InvalidTargetFolder", resourceCulture);
            }
        }
        
        internal static string PleaseSelectAnExistingFolder {
            get {
                return ResourceManager.GetString("PleaseSelectAnExistingFolder", resourceCulture);
            }
        }
        
        internal static string PleaseSelectIsoxmlSource {
            get {
                return ResourceManager.GetString("PleaseSelectIsoxmlSource", resourceCulture);
            }
        }
        
        internal static string SelectTargetFolderWithFullAccess {
            get {
                return ResourceManager.GetString("SelectTargetFolderWithFullAccess", resourceCulture);
            }
        }
        
        internal static string SourceFileDoesntExistOrEmpty_1 {
            get {
                return ResourceManager.GetString("SourceFileDoesntExistOrEmpty_1", resourceCulture);
            }
        }
        
        internal static string SuccessfulConversion_3 {
            get {
                return ResourceManager.GetString("SuccessfulConversion_3", resourceCulture);
            }
        }
        
        internal static string SucessfulConversion_2 {
            get {
                return ResourceManager.GetString("SucessfulConversion_2", resourceCulture);
            }
        }
        
        internal static string TargetFolderDoesntExistOrInaccessible_1 {
            get {
                return ResourceManager.GetString("TargetFolderDoesntExistOrInaccessible_1", resourceCulture);
            }
        }
        
        internal static string UnableToCreateTargetFile_1 {
            get {
                return ResourceManager.GetString("UnableToCreateTargetFile_1", resourceCulture);
            }
        }
    }
}
