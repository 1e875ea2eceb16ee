using System;
using System.IO;
using Library.PhotoFrameSynchronization;

namespace Example
{
    // Syncs "$HOME\My uFOTO Music" to "My uFOTO Music" on the drive given (default "/") and
    // prints what SychronizeFile returned.
    class Program
    {
        static void Main(string[] args)
        {
            DriveInfo drive = new DriveInfo(args.Length > 0 ? args[0] : "/");
            MusicPhotoFrameInfo frame = new MusicPhotoFrameInfo(ref drive);
            frame.CompareFile();
            Console.WriteLine(frame.SychronizeFile());
        }
    }
}
