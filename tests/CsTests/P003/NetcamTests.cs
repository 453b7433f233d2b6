using System;
using System.Linq;
using System.Reflection;
using System.Threading;
using DirectShowLib;
using RenvoLor;
using Xunit;

namespace CsTests.P003
{
    /// <summary>The RTSP camera: source, preview, callbacks, audio and loss of the camera.</summary>
    public class NetcamTests : StandInTest
    {
        private const string Uri = "rtsp://camera.invalid/stream1";

        [Fact]
        public void PreviewsTheCameraWithVideoAndAudioCallbacks()
        {
            var camera = StandInDevices.AddNetcam(Uri);
            var n = new Netcam();
            var video = new Received();
            var audio = new Received();
            int rate = 0;
            Assert.Equal((int)Netcam.ErrorType.NotRunning, n.RegisterCallback(video.Callback));
            Assert.Equal((int)Netcam.ErrorType.NotRunning, n.RegisterAudioCallback(audio.Callback));

            Assert.Equal(0, n.SetSource(Uri));
            Assert.Equal(0, n.StartPreview());
            Assert.Equal((int)Netcam.ErrorType.Running, n.SetSource("rtsp://camera.invalid/stream2"));
            Assert.Equal(0, n.RegisterCallback(video.Callback));
            Assert.Equal(0, n.RegisterAudioCallback(audio.Callback));
            Assert.Equal(0, n.RepaintPreview(new IntPtr(0x1010)));
            Assert.Equal(0, n.ResizePreview(new DsRect(0, 0, 640, 360)));
            Assert.True(Until(() => video.Samples.Count >= 3 && audio.Samples.Count >= 2));
            Assert.Equal(new byte[] { 0, 0, 0, 1 }, video.Samples.First().Take(4));
            Assert.Equal(0, n.GetAudioSamplerate(ref rate));
            Assert.Equal(16000, rate);
            var image = new byte[1280 * 720 * 4];
            int size = 0;
            Assert.Equal(0, n.TakeSnapshot(ref image, ref size));
            Assert.Equal(1280 * 720 * 4, size);
            var evr = (IMFVideoDisplayControl)typeof(Netcam).GetField("m_vMfCtrl", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(n);
            var rect = new DsRect();
            evr.GetVideoPosition(new MFVideoNormalizedRect(), rect);
            Assert.Equal(new[] { 0, 0, 640, 360 }, new[] { rect.left, rect.top, rect.right, rect.bottom }); // kept by the snapshot

            Assert.False(n.DeviceLost());
            camera.Unplug();
            Assert.True(n.DeviceLost());
            Assert.Equal(0, n.StopStream());
            Assert.False(n.DeviceLost());
        }

        [Fact]
        public void MulawAudioGoesThroughTheAcmDecoderAndACameraWithoutAudioHasNone()
        {
            var mulaw = StandInDevices.AddNetcam(Uri);
            mulaw.AudioFormatTag = 7;
            mulaw.SampleRate = 8000;
            StandInDevices.AddNetcam("rtsp://camera.invalid/silent").AudioFormatTag = 0;
            int rate = 0;

            var n = new Netcam();
            n.SetRendererType(Netcam.Renderer.Vmr9);
            n.SetDecoderType(Netcam.Decoder.D3D11);
            n.SetSource(Uri);
            Assert.Equal(0, n.StartPreview());
            Assert.Equal(0, n.GetAudioSamplerate(ref rate));
            Assert.Equal(8000, rate);
            n.StopStream();

            n.SetSource("rtsp://camera.invalid/silent");
            Assert.Equal(0, n.StartPreview());
            Assert.Equal((int)Netcam.ErrorType.NotRunning, n.GetAudioSamplerate(ref rate));
            Assert.Equal((int)Netcam.ErrorType.NotRunning, n.RegisterAudioCallback(new Received().Callback));
            n.StopStream();
        }

        [Fact]
        public void ConnectsOnTheThirdTryAndGivesUpAfterThree()
        {
            var camera = StandInDevices.AddNetcam(Uri);
            var n = new Netcam();
            n.SetSource(Uri);
            camera.RefuseConnections(3);
            Assert.Equal(-1, n.StartPreview());
            n.StopStream();

            camera.RefuseConnections(2);
            Assert.Equal(0, n.StartPreview());
            n.StopStream();

            n.SetSource("rtsp://camera.invalid/unknown");
            Assert.Equal(-1, n.StartPreview());
            n.StopStream();
        }
    }
}
