using System;
using System.IO;
using System.Windows.Forms;
using Library.PhotoFrameSynchronization;
using Xunit;

namespace Library.Tests
{
    // Run with HOME at a scratch folder (the Makefile does): the computer's music folder is
    // "$HOME/My uFOTO Music", the frame's "/My uFOTO Music".
    public class SynchronizationTests : IDisposable
    {
        static readonly string Computer = Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "/My uFOTO Music";
        const string Frame = "/My uFOTO Music";
        // Answers every modal message box from the test thread's own message loop, so that an
        // error fails the test instead of waiting for a click.
        readonly Timer Answer = new Timer { Interval = 100 };

        public SynchronizationTests()
        {
            Dispose();
            Directory.CreateDirectory(Computer + "/sub");
            Answer.Tick += (s, e) =>
            {
                foreach (Form form in Application.OpenForms)
                {
                    if (form.Modal) { form.DialogResult = DialogResult.OK; return; }
                }
            };
            Answer.Start();
        }

        public void Dispose()
        {
            Answer.Stop();
            foreach (string folder in new[] { Computer, Frame })
            {
                if (Directory.Exists(folder)) Directory.Delete(folder, true);
            }
        }

        static bool Sync()
        {
            DriveInfo drive = new DriveInfo("/");
            MusicPhotoFrameInfo frame = new MusicPhotoFrameInfo(ref drive);
            frame.CompareFile();
            return frame.SychronizeFile();
        }

        static void Write(string path, int length)
        {
            File.WriteAllBytes(path, new byte[length]);
        }

        static string[] Names(string folder)
        {
            string[] names = Array.ConvertAll(Directory.GetFiles(folder), Path.GetFileName);
            Array.Sort(names, StringComparer.Ordinal);
            return names;
        }

        [Fact]
        public void SyncCopiesNewAndChangedSongsAndRemovesDeletedOnes()
        {
            Write(Computer + "/a.mp3", 100);
            Write(Computer + "/b.MP3", 200);
            Write(Computer + "/sub/c.mp3", 300);
            Write(Computer + "/notes.txt", 10);
            Write(Computer + "/d.Mp3", 10);

            Assert.True(Sync());
            Assert.Equal(new[] { "a.mp3", "b.MP3" }, Names(Frame));
            Assert.Equal(300, new FileInfo(Frame + "/sub/c.mp3").Length);

            File.Delete(Computer + "/b.MP3");
            Write(Computer + "/a.mp3", 150);
            Write(Frame + "/kept.txt", 1);
            Write(Frame + "/kept.Mp3", 1);
            Assert.True(Sync());
            Assert.Equal(new[] { "a.mp3", "kept.Mp3", "kept.txt" }, Names(Frame));
            Assert.Equal(150, new FileInfo(Frame + "/a.mp3").Length);
            Assert.True(File.Exists(Frame + "/sub/c.mp3"));
        }

        [Fact]
        public void FailuresReturnFalseAndLeaveNoWindowOpen()
        {
            // A frame folder whose computer folder can't be created, as a file stands there.
            Write(Computer + "/gone", 1);
            Directory.CreateDirectory(Frame + "/gone");
            Write(Frame + "/gone/e.mp3", 1);
            Assert.False(Sync());
            Assert.Empty(Application.OpenForms);

            // A song that can't be copied, as a folder of its name stands on the frame.
            File.Delete(Computer + "/gone");
            Write(Computer + "/f.mp3", 1);
            Directory.CreateDirectory(Frame + "/f.mp3");
            Assert.False(Sync());
            Assert.Empty(Application.OpenForms);
        }
    }
}
