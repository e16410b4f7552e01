/*
 * Builds a settings folder path from a special system folder plus FolderName, and a file path
 * inside that folder from table strings. Fid and FolderName must be set before Setup, which
 * computes FolderPath and FilePath and asks Func to create the folder. OnInstall relies on
 * FolderPath already being set, and ClearFolder deletes that same folder. Load and Save are
 * overridable hooks that report success by default.
 */
using System;

namespace Utils
{
    public class AppSettings : IniFile
    {
        private string folderPath;

        private string filePath;

        private string folderName;

        /// <summary>
        /// The constructor sets this to CommonApplicationData. It picks the base folder in
        /// CreateFolderPath and decides whether OnInstall grants access or creates the folder.
        /// </summary>
        private Environment.SpecialFolder fid;

        public string FolderPath

        {
            get
            {
                return folderPath;
            }
            protected set
            {
                folderPath = value;
            }
        }

        public string FilePath

        {
            get
            {
                return filePath;
            }
            protected set
            {
                filePath = value;
            }
        }

        public string FolderName

        {
            get
            {
                return folderName;
            }
            set
            {
                folderName = value;
            }
        }

        public Environment.SpecialFolder Fid

        {
            get
            {
                return fid;
            }
            set
            {
                fid = value;
            }
        }

        /// <summary>
        /// CreateFolderPath reads Fid and FolderName, and FilePath is built from its result, so
        /// both must be set beforehand. The result of CreateFolder is ignored here.
        /// </summary>
        public virtual void Setup()
        {
            FolderPath = CreateFolderPath();
            FilePath = FolderPath + StringTable.Get(19476) + FolderName + StringTable.Get(58220);
            Func.CreateFolder(FolderPath);
        }

        /// <summary>
        /// Returns rc_InvalidParameter with empty details when FolderPath is null or empty, as
        /// before Setup runs. For the common data folder it grants access instead of creating the
        /// folder. A failed grant or create, or a failed writability check, returns
        /// rc_FileAccessDenied with a message that contains the path.
        /// </summary>
        public ERetcode OnInstall(out string errorDetails)
        {
            errorDetails = "";
            if (StringExtensions.IsNullOrEmpty(FolderPath))
            {
                return ERetcode.rc_InvalidParameter;
            }
            if (Fid == Environment.SpecialFolder.CommonApplicationData)
            {
                if (!Func.Folder_GrantAccess(FolderPath))
                {
                    errorDetails = StringTable.Get(58232) + FolderPath + StringTable.Get(58284);
                    return ERetcode.rc_FileAccessDenied;
                }
            }
            else if (!Func.CreateFolder(FolderPath))
            {
                errorDetails = StringTable.Get(58232) + FolderPath + StringTable.Get(58284);
                return ERetcode.rc_FileAccessDenied;
            }
            if (!Func.IsFolderWritable(FolderPath))
            {
                errorDetails = StringTable.Get(58356) + FolderPath + StringTable.Get(58412);
                return ERetcode.rc_FileAccessDenied;
            }
            return ERetcode.rc_Ok;
        }

        /// <summary>
        /// Uses the current FolderPath and leaves FilePath unchanged.
        /// </summary>
        public void ClearFolder()
        {
            Func.DeleteFolder(FolderPath);
        }

        /// <summary>
        /// Virtual so a subclass can choose another location. Setup stores the result as
        /// FolderPath.
        /// </summary>
        protected virtual string CreateFolderPath()
        {
            return Environment.GetFolderPath(Fid) + StringTable.Get(19476) + FolderName;
        }

        public virtual bool Load()
        {
            return true;
        }

        public virtual bool Save()
        {
            return true;
        }

        public AppSettings()
        {
            fid = Environment.SpecialFolder.CommonApplicationData;
        }
    }
}
