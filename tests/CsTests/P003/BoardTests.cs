using System;
using System.Linq;
using DirectShowLib;
using RenvoLor;
using Xunit;

namespace CsTests.P003
{
    /// <summary>Board enumeration, the board session, configuration and overlays.</summary>
    public class BoardTests : StandInTest
    {
        [Fact]
        public void GetDevicesListsTheBoardsOfEachType()
        {
            Assert.Empty(SensorayDet.GetDevices(SensorayDet.BoardType.S2253));
            StandInDevices.AddSensoray2253();
            StandInDevices.AddSensoray2263();
            StandInDevices.AddSensoray2253(225302);

            var s2253 = SensorayDet.GetDevices(SensorayDet.BoardType.S2253);
            var s2263 = SensorayDet.GetDevices(SensorayDet.BoardType.S2263);

            Assert.Equal(2, s2253.Count);
            Assert.NotEqual(s2253[0], s2253[1]);
            Assert.Single(s2263);
            Assert.Contains("pid_2263", s2263[0]);
        }

        [Fact]
        public void S2253SessionOpensSetsTheClockAndSeesRemovalAndReboot()
        {
            var board = StandInDevices.AddSensoray2253();
            var s = new Sensoray(Sensoray.BoardType.S2253, 0);
            Assert.Equal(-1, s.SetClock(true)); // the clock needs an open board

            Assert.Equal(0, s.Open());
            s.SetRemoveMsg(new IntPtr(0x1234), 0x8002);
            Assert.Equal(0, s.SetClock(true));
            Assert.InRange((double)board.ClockSeconds, (DateTime.UtcNow - new DateTime(1970, 1, 1)).TotalSeconds - 5, (DateTime.UtcNow - new DateTime(1970, 1, 1)).TotalSeconds + 1);
            int serial = 0, firmware = 0;
            Assert.Equal(0, s.GetSerialNumber(ref serial));
            Assert.Equal(225301, serial);
            Assert.Equal(0, s.GetFirmwareVersion(ref firmware));
            Assert.Equal(0x137, firmware);
            Assert.Equal(-1, s.FirmwareUpdateMode());

            Assert.False(s.DeviceRemoval());
            Assert.Equal(0, s.RebootEncoder());
            Assert.True(s.DeviceRemoval());
            Assert.False(s.DeviceRemoval());
            board.Unplug();
            Assert.True(s.DeviceRemoval());

            s.Close();
            Assert.Equal(-1, s.SetClock(true));
        }

        [Fact]
        public void S2263SessionRebootsAndEntersFirmwareModeThroughTheExtensionUnit()
        {
            var board = StandInDevices.AddSensoray2263();
            var s = new Sensoray(Sensoray.BoardType.S2263, 0);

            Assert.False(s.DeviceRemoval());
            Assert.Equal(0, s.FirmwareUpdateMode());
            Assert.Equal(1, board.GetControl(Sensoray2263Board.XuCommand)[0]);
            Assert.Equal(0, s.RebootEncoder());
            Assert.True(s.DeviceRemoval());
            int serial = 0;
            Assert.Equal(0, s.GetSerialNumber(ref serial));
            Assert.Equal(226301, serial);
            s.Close();
        }

        [Fact]
        public void S2253ConfigurationIsKeptByTheBoard()
        {
            var board = StandInDevices.AddSensoray2253();
            var s = new Sensoray(Sensoray.BoardType.S2253, 0);
            Assert.Equal(0, s.Open());

            Assert.Equal(0, s.SetVideoStandard(Sensoray.VideoStandard.Ntsc));
            int standard = 0, left = -1, top = -1, width = 0, height = 0;
            Assert.Equal(0, s.GetVideoStandard(ref standard));
            Assert.Equal((int)Sensoray.VideoStandard.Ntsc, standard);
            Assert.Equal(0, s.GetInputCrop(ref left, ref top, ref width, ref height));
            Assert.Equal(new[] { 0, 0, 720, 480 }, new[] { left, top, width, height });
            s.GetPreviewSize(out width, out height);
            Assert.Equal(480, height);

            int bitrate = 6000000, gop = 0, level = 140;
            Assert.Equal(0, s.SetBitrate(ref bitrate));
            bitrate = 0;
            Assert.Equal(0, s.GetBitrate(ref bitrate));
            Assert.Equal(6000000, bitrate);
            Assert.Equal(0, s.SetGopSize(15));
            Assert.Equal(0, s.GetGopSize(ref gop));
            Assert.Equal(15, gop);
            var profile = Sensoray.H264Profile.Baseline;
            Assert.Equal(0, s.SetH264Profile(Sensoray.H264Profile.High));
            Assert.Equal(0, s.GetH264Profile(ref profile));
            Assert.Equal(Sensoray.H264Profile.High, profile);
            Assert.Equal(0, s.SetBrightness(ref level));
            level = 0;
            Assert.Equal(0, s.GetBrightness(ref level));
            Assert.Equal(140, level);

            var mode = Sensoray.InterlaceMode.Interlace;
            Assert.Equal(0, s.SetInterlaceMode(Sensoray.InterlaceMode.Deinterlace));
            Assert.Equal(0, s.GetInterlaceMode(ref mode));
            Assert.Equal(Sensoray.InterlaceMode.Deinterlace, mode);
            Assert.Equal(0, s.SetInterlaceMode(Sensoray.InterlaceMode.Interlace));
            Assert.Equal(0, s.GetInterlaceMode(ref mode));
            Assert.Equal(Sensoray.InterlaceMode.Interlace, mode);

            bool locked = false;
            Assert.Equal(0, s.GetVideoLock(ref locked));
            Assert.True(locked);
            board.SignalLocked = false;
            Assert.Equal(0, s.GetVideoLock(ref locked));
            Assert.False(locked);
            s.Close();
        }

        [Fact]
        public void S2253ConfigurationRulesRefuseOutOfRangeAndRunningChanges()
        {
            StandInDevices.AddSensoray2253();
            var s = new Sensoray(Sensoray.BoardType.S2253, 0);
            Assert.Equal(0, s.Open());
            Assert.Equal(-1, s.SetFixedQp(43, 0));
            Assert.Equal(0, s.SetFixedQp(30, 32));
            int i = 0, p = 0;
            Assert.Equal(0, s.GetFixedQp(ref i, ref p));
            Assert.Equal(new[] { 30, 32 }, new[] { i, p });

            Assert.Equal(0, s.StartPreview());
            int bitrate = 1000000;
            Assert.Equal((int)Sensoray.ErrorType.Running, s.SetBitrate(ref bitrate));
            Assert.Equal((int)Sensoray.ErrorType.Running, s.SetGopSize(10));
            Assert.Equal((int)Sensoray.ErrorType.Running, s.SetVideoStandard(Sensoray.VideoStandard.Pal));
            s.StopStream();
            s.Close();
        }

        [Fact]
        public void S2263ConfigurationGoesThroughTheExtensionUnitControls()
        {
            StandInDevices.AddSensoray2263();
            var s = new Sensoray(Sensoray.BoardType.S2263, 0);

            int bitrate = 50000;
            Assert.Equal(0, s.SetBitrate(ref bitrate));
            Assert.Equal(0, s.GetBitrate(ref bitrate));
            Assert.Equal(20000, bitrate); // kept within 100..20000 kbit/s
            bitrate = 5;
            s.SetBitrate(ref bitrate);
            s.GetBitrate(ref bitrate);
            Assert.Equal(100, bitrate);

            var level = Sensoray.H264Level.L1B;
            var profile = Sensoray.H264Profile.Baseline;
            Assert.Equal(0, s.SetH264Level(Sensoray.H264Level.L4_0));
            Assert.Equal(0, s.SetH264Profile(Sensoray.H264Profile.High));
            Assert.Equal(0, s.GetH264Level(ref level));
            Assert.Equal(0, s.GetH264Profile(ref profile));
            Assert.Equal(Sensoray.H264Level.L4_0, level);
            Assert.Equal(Sensoray.H264Profile.High, profile);

            int gop = 0, width = 0, height = 0, framerate = 0, interlace = 0, input = 0;
            Assert.Equal(0, s.SetGopSize(30));
            Assert.Equal(0, s.GetGopSize(ref gop));
            Assert.Equal(30, gop);
            var ratio = Sensoray.AspectRatio.None;
            Assert.Equal(0, s.SetAspectRatio(Sensoray.AspectRatio.R16_9));
            Assert.Equal(0, s.GetAspectRatio(ref ratio));
            Assert.Equal(Sensoray.AspectRatio.R16_9, ratio);
            var audio = Sensoray.AudioMode.None;
            Assert.Equal(0, s.SetAudioMode(Sensoray.AudioMode.S2263Aac));
            Assert.Equal(0, s.GetAudioMode(ref audio));
            Assert.Equal(Sensoray.AudioMode.S2263Aac, audio);
            var output = Sensoray.OutputStandard.Auto;
            Assert.Equal(0, s.SetOutputStandard(Sensoray.OutputStandard.m720P50));
            Assert.Equal(0, s.GetOutputStandard(ref output));
            Assert.Equal(Sensoray.OutputStandard.m720P50, output);

            Assert.Equal(0, s.GetVideoInfo(ref width, ref height, ref framerate, ref interlace));
            Assert.Equal(new[] { 720, 576, 25, 1 }, new[] { width, height, framerate, interlace });
            Assert.Equal(0, s.SetInput(1));
            Assert.Equal(0, s.GetInput(ref input));
            Assert.Equal(1, input);
            Assert.True(s.SetInput(3) < 0);
            int colour = 90;
            Assert.Equal(0, s.SetSaturation(ref colour));
            colour = 0;
            Assert.Equal(0, s.GetSaturation(ref colour));
            Assert.Equal(90, colour);
        }

        [Fact]
        public void S2263AhdStandardNeedsTheFirmwareVersionReadFirstAndRecentFirmware()
        {
            StandInDevices.AddSensoray2263(firmware: 0x1000);
            StandInDevices.AddSensoray2263(firmware: 0x1010);
            var old = new Sensoray(Sensoray.BoardType.S2263, 0);
            var recent = new Sensoray(Sensoray.BoardType.S2263, 1);

            Assert.Equal(-1, recent.SetAhdStandard(Sensoray.AhdStandard.Ahd, 1280, 720, 25000));
            int firmware = 0;
            Assert.Equal(0, old.GetFirmwareVersion(ref firmware));
            Assert.Equal(0x1000, firmware);
            Assert.Equal(-1, old.SetAhdStandard(Sensoray.AhdStandard.Ahd, 1280, 720, 25000));
            Assert.Equal(0, recent.GetFirmwareVersion(ref firmware));
            Assert.Equal(-1, recent.SetAhdStandard(Sensoray.AhdStandard.Cvbs, 1280, 720, 25000)); // CVBS is 720 wide
            Assert.Equal(0, recent.SetAhdStandard(Sensoray.AhdStandard.Ahd, 1280, 720, 25000));

            var standard = Sensoray.AhdStandard.Cvbs;
            int width = 0, height = 0;
            Assert.Equal(0, recent.GetAhdStandard(ref standard));
            Assert.Equal(Sensoray.AhdStandard.Ahd, standard);
            recent.GetVideoWidth(ref width);
            recent.GetVideoHeight(ref height);
            Assert.Equal(new[] { 1280, 720 }, new[] { width, height });
        }

        [Fact]
        public void S2253OverlaysSetTheOsdTextAndBitmaps()
        {
            var board = StandInDevices.AddSensoray2253();
            var s = new Sensoray(Sensoray.BoardType.S2253, 0);
            Assert.Equal(0, s.Open());

            int mode = (int)(Sensoray.OverlayMode.Font16x16 | Sensoray.OverlayMode.BackTransparent);
            Assert.Equal(0, s.OverlayText("Depth 12.4 m", mode, 15, 10, 3));
            Assert.Equal("Depth 12.4 m", board.OsdText);
            byte[] bitmap = Enumerable.Repeat((byte)0x80, 64).ToArray();
            Assert.Equal(0, s.OverlayData(bitmap, bitmap.Length, 100, 50, 0, 2, 3));
            Assert.Equal(0, s.OverlayData(bitmap, bitmap.Length, 200, 50, 0, 2, 4));
            Assert.Equal(2, board.OverlayCount);
            Assert.Equal(-1, s.OverlayData(bitmap, bitmap.Length, 0, 0, 0, 2, 16));
            Assert.Equal(-1, s.OverlayMove(10, 10, 0, 2, 3)); // moving and showing are 2263 commands
            Assert.Equal(-1, s.OverlayShow(1, 2, 3));
            s.Close();
        }
    }
}
