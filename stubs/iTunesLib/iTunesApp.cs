// Stand-in for the iTunes application object (COM class iTunes.Application of the iTunesLib type
// library) that 024 Zenvitor.iTunes drives. There is no COM here: the class is the program-side
// object itself, with the members 024 calls. Its library is kept for the life of the process;
// AddFile takes audio files (by extension) and reads the length of WAV files from their header.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;

namespace iTunesLib
{
    [ProgId("iTunes.Application")]
    public class iTunesApp
    {
        private static readonly IITLibraryPlaylist Library = new IITLibraryPlaylist();
        private bool quit;

        public string Version => Running(GetType().Assembly.GetName().Version.ToString());

        public IITLibraryPlaylist LibraryPlaylist => Running(Library);

        /// <summary>After Quit the object is gone: every member throws, as a released COM server does.</summary>
        public void Quit() => quit = true;

        private T Running<T>(T value)
        {
            if (quit)
                throw new COMException("The RPC server is unavailable.", unchecked((int)0x800706BA));
            return value;
        }
    }

    public class IITTrack
    {
        public string Location { get; internal set; }
        public string Name { get; internal set; }
        /// <summary>Seconds.</summary>
        public int Duration { get; internal set; }
    }

    public class IITTrackCollection
    {
        internal readonly List<IITTrack> Items = new List<IITTrack>();
        public int Count => Items.Count;
    }

    public class IITOperationStatus
    {
        public bool InProgress => false;
        public IITTrackCollection Tracks { get; } = new IITTrackCollection();
    }

    public class IITLibraryPlaylist
    {
        private static readonly string[] AudioExtensions = { ".mp3", ".m4a", ".aac", ".wav", ".aif", ".aiff" };

        public IITTrackCollection Tracks { get; } = new IITTrackCollection();

        /// <summary>The length of all tracks, "m:ss".</summary>
        public string Time
        {
            get
            {
                var seconds = Tracks.Items.Sum(t => t.Duration);
                return (seconds / 60) + ":" + (seconds % 60).ToString("00");
            }
        }

        public IITOperationStatus AddFile(string filePath)
        {
            var status = new IITOperationStatus();
            if (File.Exists(filePath) && AudioExtensions.Contains(Path.GetExtension(filePath).ToLowerInvariant()))
            {
                var track = new IITTrack { Location = filePath, Name = Path.GetFileNameWithoutExtension(filePath), Duration = WaveSeconds(filePath) };
                lock (Tracks)
                    Tracks.Items.Add(track);
                status.Tracks.Items.Add(track);
            }
            return status;
        }

        private static int WaveSeconds(string file)
        {
            try
            {
                using (var reader = new BinaryReader(File.OpenRead(file)))
                {
                    if (new string(reader.ReadChars(4)) != "RIFF")
                        return 0;
                    reader.ReadBytes(8);
                    var bytesPerSecond = 0;
                    while (true)
                    {
                        var id = new string(reader.ReadChars(4));
                        var size = reader.ReadInt32();
                        if (id == "fmt ")
                        {
                            reader.ReadBytes(8);
                            bytesPerSecond = reader.ReadInt32();
                            reader.ReadBytes(size - 12);
                        }
                        else if (id == "data")
                            return bytesPerSecond > 0 ? size / bytesPerSecond : 0;
                        else
                            reader.ReadBytes(size);
                    }
                }
            }
            catch (Exception)
            {
                return 0;
            }
        }
    }
}
