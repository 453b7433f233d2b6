using System;
using System.IO;
using System.Threading;
using DirectShowLib;
using RenvoLor;

namespace RenvoLorExample
{
    /// <summary>
    /// Registers a stand-in Sensoray 2253, opens it, records a second of its transport stream to
    /// record.ts in the folder given (the current folder by default) while counting the record
    /// callbacks, then plays the file back.
    /// </summary>
    internal static class Program
    {
        private static int Main(string[] args)
        {
            string folder = args.Length > 0 ? args[0] : Directory.GetCurrentDirectory();
            Directory.CreateDirectory(folder);
            string file = Path.Combine(folder, "record.ts");

            StandInDevices.AddSensoray2253();
            Console.WriteLine("2253 boards: " + string.Join(", ", SensorayDet.GetDevices(SensorayDet.BoardType.S2253)));

            var board = new Sensoray(Sensoray.BoardType.S2253, 0);
            if (board.Open() < 0)
                return Fail("open");
            int serial = 0;
            board.GetSerialNumber(ref serial);
            Console.WriteLine($"opened board {serial}, clock set: {board.SetClock(true) == 0}");

            int callbacks = 0, bytes = 0;
            board.SetFileName(file);
            if (board.StartRecord() < 0)
                return Fail("record");
            board.RegisterCallback((frame, size) => { callbacks++; bytes += size; return 0; });
            Thread.Sleep(1000);
            board.RegisterCallback(null);
            board.StopRecord();
            board.Close();
            Console.WriteLine($"recorded {new FileInfo(file).Length} bytes to {file}; {callbacks} callbacks, {bytes} bytes");

            var player = new Playback();
            if (player.StartPreview(file) < 0 || player.Resume() < 0)
                return Fail("playback");
            player.GetLength(out long length);
            Thread.Sleep(500);
            player.GetPosition(out long position);
            var image = new byte[720 * 576 * 4];
            int imageSize = 0;
            int snapshot = player.TakeSnapshot(ref image, ref imageSize);
            player.StopStream();
            Console.WriteLine($"played {position / 10000} ms of {length / 10000} ms; snapshot {(snapshot == 0 ? imageSize + " bytes" : "failed")}");
            return 0;
        }

        private static int Fail(string what)
        {
            Console.Error.WriteLine(what + " failed");
            return 1;
        }
    }
}
