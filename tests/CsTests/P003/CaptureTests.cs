using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using DirectShowLib;
using RenvoLor;
using Xunit;

namespace CsTests.P003
{
    /// <summary>Live preview, snapshot, the record and stream feed, and the audio monitor of the boards.</summary>
    public class CaptureTests : StandInTest
    {
        private static readonly IntPtr Window = new IntPtr(0x2253);

        [Theory]
        [InlineData(Sensoray.Renderer.Evr, Sensoray.Decoder.Microsoft)]
        [InlineData(Sensoray.Renderer.Vmr9, Sensoray.Decoder.DXVA2Native)]
        [InlineData(Sensoray.Renderer.Vmr7, Sensoray.Decoder.IntelQuickSync)]
        public void S2253PreviewRunsIntoTheWindowAndGivesSnapshots(Sensoray.Renderer renderer, Sensoray.Decoder decoder)
        {
            StandInDevices.AddSensoray2253();
            var s = new Sensoray(Sensoray.BoardType.S2253, 0);
            s.SetRendererType(renderer);
            s.SetDecoderType(decoder);
            bool running = true;
            Assert.Equal((int)Sensoray.ErrorType.NotRunning, s.RepaintPreview(Window));

            Assert.Equal(0, s.StartPreview());
            Assert.Equal((int)Sensoray.ErrorType.Running, s.StartPreview());
            s.SetRendererType(Sensoray.Renderer.Evr == renderer ? Sensoray.Renderer.Vmr9 : Sensoray.Renderer.Evr);
            s.GetRendererType(out Sensoray.Renderer kept);
            Assert.Equal(renderer, kept); // no change while running
            Assert.Equal(0, s.GetPreviewStatus(ref running));
            Assert.True(running);
            Assert.Equal(0, s.RepaintPreview(Window));
            Assert.Equal(0, s.ResizePreview(new System.Drawing.Rectangle(0, 0, 640, 480)));

            var image = new byte[720 * 576 * 4];
            int size = 0;
            float fps = 0;
            Assert.True(Until(() => s.TakeSnapshot(ref image, ref size) == 0));
            Assert.Equal(720 * 576 * 4, size);
            Assert.Contains(image, b => b != 0);
            Thread.Sleep(200);
            Assert.Equal(0, s.GetPreviewFramerate(ref fps));
            Assert.InRange(fps, 5, 40);

            Assert.Equal(0, s.StopStream());
            Assert.Equal(0, s.GetPreviewStatus(ref running));
            Assert.False(running);
            Assert.Equal((int)Sensoray.ErrorType.NotRunning, s.GetPreviewFramerate(ref fps));
        }

        [Fact]
        public void PreviewWithoutABoardFails()
        {
            var s = new Sensoray(Sensoray.BoardType.S2253, 0);
            Assert.Equal(-1, s.StartPreview());
            StandInDevices.AddSensoray2253();
            Assert.Equal(-1, new Sensoray(Sensoray.BoardType.S2253, 1).StartPreview());
        }

        [Fact]
        public void EvrSnapshotKeepsTheVideoRectangle()
        {
            StandInDevices.AddSensoray2253();
            var s = new Sensoray(Sensoray.BoardType.S2253, 0);
            Assert.Equal(0, s.StartPreview());
            s.ResizePreview(new DsRect(10, 20, 330, 260));
            var image = new byte[720 * 576 * 4];
            int size = 0;
            Assert.True(Until(() => s.TakeSnapshot(ref image, ref size) == 0));

            var evr = (IMFVideoDisplayControl)typeof(Sensoray).GetField("m_vRenderer", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(s);
            var rect = new DsRect();
            evr.GetVideoPosition(new MFVideoNormalizedRect(), rect);
            Assert.Equal(new[] { 10, 20, 330, 260 }, new[] { rect.left, rect.top, rect.right, rect.bottom });
            s.StopStream();
        }

        [Fact]
        public void S2263PreviewAndDecodedPreviewRun()
        {
            StandInDevices.AddSensoray2263();
            var s = new Sensoray(Sensoray.BoardType.S2263, 0);
            var image = new byte[1920 * 1080 * 4];
            int size = 0;

            Assert.Equal(0, s.StartPreview());
            Assert.True(Until(() => s.TakeSnapshot(ref image, ref size) == 0));
            Assert.Equal(720 * 480 * 4, size);
            s.StopStream();

            var feed = new Received();
            Assert.Equal(0, s.StartDecodedPreview());
            Assert.Equal(0, s.RegisterCallback(feed.Callback));
            Assert.True(Until(() => s.TakeSnapshot(ref image, ref size) == 0 && feed.Samples.Count > 2));
            Assert.Equal(1920 * 1080 * 4, size);
            Assert.True(feed.Samples.TryPeek(out byte[] h264));
            Assert.Equal(new byte[] { 0, 0, 0, 1 }, h264.Take(4));
            s.StopStream();
        }

        [Fact]
        public void S2253RecordWritesTheTransportStreamAndFeedsTheCallback()
        {
            StandInDevices.AddSensoray2253();
            var s = new Sensoray(Sensoray.BoardType.S2253, 0);
            string file = Path.Combine(Folder, "dive.ts");
            var feed = new Received();
            bool recording = false;
            Assert.Equal((int)Sensoray.ErrorType.NotRunning, s.RegisterCallback(feed.Callback));

            Assert.Equal(0, s.SetFileName(file));
            Assert.Equal(0, s.StartRecord());
            Assert.Equal((int)Sensoray.ErrorType.Running, s.StartRecord());
            Assert.Equal((int)Sensoray.ErrorType.Running, s.SetFileName(file + "2"));
            Assert.Equal(0, s.RegisterCallback(feed.Callback));
            Assert.Equal(0, s.GetRecordStatus(ref recording));
            Assert.True(recording);
            Assert.True(Until(() => feed.Samples.Count >= 3));
            Assert.Equal(0, s.RegisterCallback(null));
            Assert.Equal(0, s.StopRecord());

            Assert.False(feed.SizeMismatch);
            Assert.All(feed.Samples, b => Assert.True(b.Length % 188 == 0 && b[0] == 0x47));
            byte[] ts = File.ReadAllBytes(file);
            Assert.True(ts.Length >= 3 * 188 && ts.Length % 188 == 0);
            Assert.Equal(4113, ((ts[1] & 0x1F) << 8) | ts[2]);
        }

        [Fact]
        public void S2253RecordFeedRunsWithoutAFile()
        {
            StandInDevices.AddSensoray2253();
            var s = new Sensoray(Sensoray.BoardType.S2253, 0);
            var feed = new Received();
            Assert.Equal(0, s.StartRecord());
            Assert.Equal(0, s.RegisterCallback(feed.Callback));
            Assert.True(Until(() => feed.Samples.Count >= 2));
            s.StopRecord();
            // A null file name also means no file.
            Assert.Equal(0, s.SetFileName(null));
            Assert.Equal(0, s.StartRecord());
            s.StopRecord();
            Assert.Empty(Directory.GetFiles(Folder));
        }

        [Fact]
        public void S2253AudioModeAddsAudioToTheRecordedStream()
        {
            StandInDevices.AddSensoray2253();
            var s = new Sensoray(Sensoray.BoardType.S2253, 0);
            var feed = new Received();
            Assert.Equal(0, s.Open());
            Assert.Equal(0, s.SetAudioMode(Sensoray.AudioMode.S2253Aac));
            var mode = Sensoray.AudioMode.None;
            s.GetAudioMode(ref mode);
            Assert.Equal(Sensoray.AudioMode.S2253Aac, mode);
            Assert.Equal(0, s.StartRecord());
            s.RegisterCallback(feed.Callback);
            Assert.True(Until(() => feed.Samples.Count >= 2));
            s.StopRecord();
            byte[] ts = feed.Samples.First();
            var pids = Enumerable.Range(0, ts.Length / 188).Select(i => ((ts[i * 188 + 1] & 0x1F) << 8) | ts[i * 188 + 2]).Distinct();
            Assert.Equal(new[] { 4113, 4114 }, pids.OrderBy(p => p));
        }

        [Fact]
        public void S2263DecodedRecordWritesTheFileAndPreviews()
        {
            StandInDevices.AddSensoray2263();
            var s = new Sensoray(Sensoray.BoardType.S2263, 0);
            string file = Path.Combine(Folder, "hd.ts");
            bool recording = false;
            Assert.Equal(0, s.SetFileName(file));
            Assert.Equal(0, s.StartDecodedRecord());
            Assert.Equal(0, s.GetRecordStatus(ref recording));
            Assert.True(recording);
            var image = new byte[1920 * 1080 * 4];
            int size = 0;
            Assert.True(Until(() => s.TakeSnapshot(ref image, ref size) == 0 && new FileInfo(file).Length > 0));
            s.StopStream();
            Assert.Equal(0x00, File.ReadAllBytes(file)[0]);
        }

        [Fact]
        public void S2253AudioMonitorPlaysWithCallbackAndVolume()
        {
            StandInDevices.AddSensoray2253();
            var s = new Sensoray(Sensoray.BoardType.S2253, 0);
            var pcm = new Received();
            bool full = false;
            Assert.Equal((int)Sensoray.ErrorType.NotRunning, s.RegisterAudioCallback(pcm.Callback));
            Assert.Equal(-1, s.StartAudio()); // no sound output

            StandInDevices.AddAudioOutput();
            Assert.Equal(0, s.StartAudio());
            Assert.Equal((int)Sensoray.ErrorType.Running, s.StartAudio());
            Assert.Equal(0, s.RegisterAudioCallback(pcm.Callback));
            Assert.True(Until(() => pcm.Samples.Count >= 3));
            Assert.Equal(0, s.GetAudioStatus(ref full));
            Assert.True(full);
            Assert.Equal(0, s.SetAudioVolume(-30));
            Assert.Equal(0, s.GetAudioStatus(ref full));
            Assert.False(full);
            Assert.Equal(0, s.SetAudioVolume(12)); // above 0 dB is full volume
            Assert.Equal(0, s.GetAudioStatus(ref full));
            Assert.True(full);
            Assert.Equal(0, s.StopAudio());
            Assert.Equal(0, s.GetAudioStatus(ref full));
            Assert.False(full);

            Assert.All(pcm.Samples, b => Assert.Equal(48000 / 100 * 4, b.Length));
            Assert.Contains(pcm.Samples.First(), b => b != 0);
        }
    }
}
