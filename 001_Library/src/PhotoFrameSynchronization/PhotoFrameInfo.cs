using System;
using System.Collections.Generic;
using System.IO;

namespace Library.PhotoFrameSynchronization
{
    public abstract class PhotoFrameInfo
    {
        protected DriveInfo PhotoFrameDrive;
        protected DriveInfo ComputerDrive;
        protected String ComputerPath;
        protected String PhotoFramePath;
        // Folders on the frame and the computer's files to copy into each, kept in step by index.
        protected List<DirectoryInfo> PhotoFrameNeedDirectory = new List<DirectoryInfo>();
        protected List<List<FileInfo>> PhotoFrameNeedFile = new List<List<FileInfo>>();
        // Folders on the computer and the frame's files of each that the computer no longer has.
        protected List<DirectoryInfo> ComputerNeedDirectory = new List<DirectoryInfo>();
        protected List<List<FileInfo>> ComputerNeedFile = new List<List<FileInfo>>();
        protected SychronizeForm SychronizeForm;

        protected abstract bool CheckFileExtension(String s);
        public abstract Boolean SychronizeFile();

        /// <summary>
        /// Fills the four lists; called before SychronizeFile.
        /// </summary>
        public void CompareFile()
        {
            PhotoFrameNeedDirectory.Clear();
            PhotoFrameNeedFile.Clear();
            ComputerNeedDirectory.Clear();
            ComputerNeedFile.Clear();
            CompareFolders(ComputerPath, PhotoFramePath, PhotoFrameNeedDirectory, PhotoFrameNeedFile, true);
            CompareFolders(PhotoFramePath, ComputerPath, ComputerNeedDirectory, ComputerNeedFile, false);
        }

        // Pairs each folder below source with the folder of the same path below target, and lists
        // the source files that the target folder lacks: by name and length when copying, by name
        // alone when removing. A folder that does not exist counts as empty.
        private void CompareFolders(String source, String target, List<DirectoryInfo> directories, List<List<FileInfo>> files, bool copying)
        {
            DirectoryInfo root = new DirectoryInfo(source);
            List<DirectoryInfo> folders = new List<DirectoryInfo>();
            folders.Add(root);
            if (root.Exists)
            {
                folders.AddRange(root.GetDirectories("*", SearchOption.AllDirectories));
            }
            foreach (DirectoryInfo folder in folders)
            {
                DirectoryInfo pair = new DirectoryInfo(target + folder.FullName.Substring(root.FullName.Length));
                List<FileInfo> need = new List<FileInfo>();
                foreach (FileInfo item in folder.Exists ? folder.GetFiles() : new FileInfo[0])
                {
                    if (!CheckFileExtension(item.Extension))
                    {
                        continue;
                    }
                    FileInfo other = new FileInfo(Path.Combine(pair.FullName, item.Name));
                    if (!(other.Exists && (!copying || other.Length == item.Length)))
                    {
                        need.Add(item);
                    }
                }
                directories.Add(pair);
                files.Add(need);
            }
        }

        /// <summary>
        /// The number of files to copy for true, to remove for false.
        /// </summary>
        protected int SumAllItems(bool copying)
        {
            int count = 0;
            foreach (var list in copying ? PhotoFrameNeedFile : ComputerNeedFile)
            {
                count += list.Count;
            }
            return count;
        }

        protected void WakeUpForm()
        {
            SychronizeForm = new SychronizeForm();
            SychronizeForm.Show();
        }

        protected void ShutForm()
        {
            if (SychronizeForm != null)
            {
                SychronizeForm.Close();
                SychronizeForm = null;
            }
        }
    }
}
