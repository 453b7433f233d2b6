using System;
using System.IO;
using System.Reflection;
using System.Threading;
using DirectShowLib;
using RenvoLor;
using Xunit;

namespace CsTests.P003
{
    /// <summary>File playback of .mp4 and .ts files.</summary>
    public class PlaybackTests : StandInTest
    {
        private const long Second = 10000000;

        /// <summary>A file of the given number of 1316-byte chunks; the stand-in plays one each 40 ms.</summary>
        private string MediaFile(string name, int chunks)
        {
            string file = Path.Combine(Folder, name);
            var data = new byte[chunks * 1316];
            new Random(1).NextBytes(data);
            File.WriteAllBytes(file, data);
            return file;
        }

        [Fact]
        public void PlaysPausesSeeksAndStops()
        {
            string file = MediaFile("dive.ts", 100);
            var p = new Playback();
            bool running = true;

            Assert.Equal(0, p.StartPreview(file));
            Assert.Equal(0, p.GetStatus(ref running));
            Assert.False(running); // built, not yet playing
            p.GetLength(out long length);
            Assert.Equal(4 * Second, length);

            Assert.Equal(0, p.Resume());
            Assert.Equal((int)-3, p.StartPreview(file));
            Assert.Equal(0, p.RepaintPreview(new IntPtr(0x2007)));
            Assert.Equal(0, p.ResizePreview(new DsRect(0, 0, 800, 450)));
            Assert.True(Until(() => { p.GetPosition(out long at); return at > 0; }));
            Assert.Equal(0, p.Pause());
            p.GetPosition(out long paused);
            Thread.Sleep(120);
            p.GetPosition(out long later);
            Assert.Equal(paused, later);

            Assert.Equal(0, p.SetPosition(2 * Second));
            p.GetPosition(out long sought);
            Assert.Equal(2 * Second, sought);
            var image = new byte[720 * 576 * 4];
            int size = 0;
            Assert.Equal(0, p.TakeSnapshot(ref image, ref size));
            Assert.Equal(720 * 576 * 4, size);

            bool full = false;
            Assert.Equal(0, p.SetAudioVolume(-40));
            Assert.Equal(0, p.GetAudioStatus(ref full));
            Assert.False(full);

            Assert.Equal(0, p.StopStream());
            Assert.Equal((int)-2, p.Pause());
            Assert.Equal((int)-2, p.SetPosition(0));
            p.GetLength(out length);
            Assert.Equal(0, length);
        }

        [Theory]
        [InlineData("clip.mp4", Playback.Renderer.Vmr9, Playback.Decoder.DXVA2Native)]
        [InlineData("CLIP.MP4", Playback.Renderer.Vmr7, Playback.Decoder.Broadcom)]
        [InlineData("clip.M2TS", Playback.Renderer.Evr, Playback.Decoder.IntelQuickSync)]
        public void PlaysEachContainerWithEachRendererAndDecoder(string name, Playback.Renderer renderer, Playback.Decoder decoder)
        {
            string file = MediaFile(name, 20);
            var p = new Playback();
            p.SetRendererType(renderer);
            p.SetDecoderType(decoder);
            Assert.Equal(0, p.StartPreview(file));
            Assert.Equal(0, p.Resume());
            float fps = 0;
            var image = new byte[720 * 576 * 4];
            int size = 0;
            Assert.True(Until(() => p.TakeSnapshot(ref image, ref size) == 0));
            Assert.Equal(720 * 576 * 4, size);
            Thread.Sleep(150);
            Assert.Equal(0, p.GetPreviewFramerate(ref fps));
            Assert.InRange(fps, 5, 40);
            p.GetRendererType(out Playback.Renderer usedRenderer);
            p.GetDecoderType(out Playback.Decoder usedDecoder);
            Assert.Equal(renderer, usedRenderer);
            Assert.Equal(decoder, usedDecoder);
            p.StopStream();
        }

        [Fact]
        public void RefusesUnknownContainersAndMissingFiles()
        {
            var p = new Playback();
            Assert.Equal(-1, p.StartPreview(MediaFile("clip.avi", 1)));
            Assert.True(p.StartPreview(Path.Combine(Folder, "missing.ts")) < 0);
        }

        [Fact]
        public void EvrSnapshotKeepsTheVideoRectangle()
        {
            var p = new Playback();
            Assert.Equal(0, p.StartPreview(MediaFile("clip.ts", 20)));
            Assert.Equal(0, p.Resume());
            p.ResizePreview(new DsRect(0, 0, 640, 360));
            var image = new byte[720 * 576 * 4];
            int size = 0;
            Assert.True(Until(() => p.TakeSnapshot(ref image, ref size) == 0));

            var evr = (IMFVideoDisplayControl)typeof(Playback).GetField("m_vRenderer", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(p);
            var rect = new DsRect();
            evr.GetVideoPosition(new MFVideoNormalizedRect(), rect);
            Assert.Equal(new[] { 0, 0, 640, 360 }, new[] { rect.left, rect.top, rect.right, rect.bottom });
            p.StopStream();
        }
    }
}
