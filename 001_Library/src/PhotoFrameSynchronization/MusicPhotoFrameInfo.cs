/*
 * Sets up and runs a one-way copy of MP3 files between a music folder under the user's Personal
 * folder and a same-named folder on the photo frame drive. The base class supplies paired lists:
 * each ComputerNeedDirectory or PhotoFrameNeedDirectory entry goes with the file list at the same
 * index in ComputerNeedFile or PhotoFrameNeedFile. SychronizeFile checks space first, then deletes
 * the ComputerNeedFile entries, then copies the PhotoFrameNeedFile entries. SumAllFileSize
 * estimates how much space those lists take.
 */
using System;
using System.IO;

namespace Library.PhotoFrameSynchronization
{
    public class MusicPhotoFrameInfo : PhotoFrameInfo
    {
        /// <summary>
        /// Stores the given drive as the frame side and takes the computer drive from the first
        /// character of the Personal folder path.
        /// </summary>
        public MusicPhotoFrameInfo(ref DriveInfo d)
        {
            PhotoFrameDrive = d;
            ComputerDrive = new DriveInfo(Environment.GetFolderPath(Environment.SpecialFolder.Personal).Substring(0,1));
            ComputerPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\\My uFOTO Music";
            PhotoFramePath = PhotoFrameDrive.RootDirectory.ToString() + "My uFOTO Music";
        }
        /// <summary>
        /// Matching is exact, so only ".mp3" and ".MP3" pass; ".Mp3" is rejected.
        /// </summary>
        protected override bool CheckFileExtension(System.String s)
        {
            if ((s.Equals(".mp3") || s.Equals(".MP3")))
            {
                return true;
            }
            return false;            
        }
        public override Boolean SychronizeFile()
        {
            // Net growth is bytes to copy minus bytes to delete. If under 1% of the frame is free
            // and growth is positive, it stops before touching any file.
            if (((PhotoFrameDrive.AvailableFreeSpace / (float)PhotoFrameDrive.TotalSize) < 0.01) && (SumAllFileSize(false) - SumAllFileSize(true) > 0))
            {
                System.Windows.Forms.MessageBox.Show("Destination drive is full.", "Error");
                return false;
            }
            // When the net growth only exceeds free space, the user may continue anyway, and the
            // copy can then fail partway through.
            if (SumAllFileSize(false) - SumAllFileSize(true) > PhotoFrameDrive.AvailableFreeSpace)
            {
                if (System.Windows.Forms.MessageBox.Show("Destination drive might not has enough space for all files, would you like to continue?"
                    , "Warning",System.Windows.Forms.MessageBoxButtons.OKCancel) == System.Windows.Forms.DialogResult.Cancel)
                {
                    return false;
                }
            }
            try
            {
                // Index i pairs each directory with its file list, so both lists must have the
                // same length and order. After a directory is created if missing, every file in
                // its list is deleted.
                for(int i=0; i< ComputerNeedDirectory.Count; i++)
                {
                    if(!ComputerNeedDirectory[i].Exists)
                    {
                            ComputerNeedDirectory[i].Create();
                    }
                    foreach (FileInfo item in ComputerNeedFile[i])
                    {
                        item.Delete();
                    }
                }
            }
            catch(Exception e)
            {
                // A failed deletion ends the run, with files deleted before the error staying
                // deleted.
                System.Windows.Forms.MessageBox.Show(e.Message);
                ShutForm();
                return false;
            }
            if (this.SumAllItems(true) != 0)
            {
                // The progress form opens only when SumAllItems(true) is nonzero, while ShutForm
                // is called on every later exit.
                WakeUpForm();
            }            
            try
            {
                for (int i = 0; i < PhotoFrameNeedDirectory.Count; i++)
                {
                    if (!PhotoFrameNeedDirectory[i].Exists)
                    {
                        PhotoFrameNeedDirectory[i].Create();
                        // Refresh reloads the cached state of the new directory before its
                        // attributes are set.
                        PhotoFrameNeedDirectory[i].Refresh();
                    }
                    // Assigning Hidden replaces all of the folder's other attributes.
                    PhotoFrameNeedDirectory[i].Attributes = FileAttributes.Hidden;
                    foreach (FileInfo item in PhotoFrameNeedFile[i])
                    {
                        SychronizeForm.UpdateSynchronizeProgress(item.Name);
                        // Each file is written under the paired frame folder by name, overwriting
                        // any existing file.
                        item.CopyTo(PhotoFrameNeedDirectory[i].FullName + "\\" + item.Name, true);
                    }
                }
            }
            catch (Exception e)
            {
                System.Windows.Forms.MessageBox.Show(e.Message);
                ShutForm();
                return false;
            }
            ShutForm();
            return true;
        }

        /// <summary>
        /// With removing true it sums the ComputerNeedFile lists; with false it sums the
        /// PhotoFrameNeedFile lists. Both branches of the serial check compute the same result.
        /// </summary>
        protected long SumAllFileSize(bool removing)
        {
            long size = 0;
            long needyushu;
            if (removing)
            {
                if (Library.Device.DeviceInfo.GetVolumeSerial(PhotoFrameDrive.Name).Equals("19088743"))
                {
                    foreach (var list in ComputerNeedFile)
                    {
                        foreach (var file in list)
                        {
                            // Each file is charged as whole 65536-byte blocks plus one extra
                            // block. For example, 100000 bytes gives 1 block plus 1, which is
                            // 131072, and exactly 65536 bytes also gives 131072.
                            needyushu = (file.Length / 65536);
                            needyushu = needyushu * 65536 + 65536;
                            size += needyushu;
                        }
                    }
                }
                else
                {
                    foreach (var list in ComputerNeedFile)
                    {
                        foreach (var file in list)
                        {
                            needyushu = (file.Length / 65536);
                            needyushu = needyushu * 65536 + 65536;
                            size += needyushu;
                        }
                    }
                }
            }
            else
            {
                if (Library.Device.DeviceInfo.GetVolumeSerial(PhotoFrameDrive.Name).Equals("19088743"))
                {
                    foreach (var list in PhotoFrameNeedFile)
                    {
                        foreach (var file in list)
                        {
                            needyushu = (file.Length / 65536);
                            needyushu = needyushu * 65536 + 65536;
                            size += needyushu;
                        }
                    }
                }
                else
                {
                    foreach (var list in PhotoFrameNeedFile)
                    {
                        foreach (var file in list)
                        {
                            needyushu = (file.Length / 65536);
                            needyushu = needyushu * 65536 + 65536;
                            size += needyushu;
                        }
                    }
                }

            }
            return size;
        }
    }
}
