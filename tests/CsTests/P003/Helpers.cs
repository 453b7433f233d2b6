using System;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.IO;
using System.Threading;
using DirectShowLib;
using RenvoLor;
using Xunit;

// The stand-in's device list is one for the process: the tests run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace CsTests.P003
{
    /// <summary>Each test starts with no stand-in device registered and a folder of its own.</summary>
    public abstract class StandInTest : IDisposable
    {
        protected readonly string Folder = Path.Combine(Path.GetTempPath(), "renvolor-" + Guid.NewGuid().ToString("N"));

        protected StandInTest()
        {
            StandInDevices.Clear();
            Directory.CreateDirectory(Folder);
        }

        public virtual void Dispose()
        {
            StandInDevices.Clear();
            Directory.Delete(Folder, true);
        }

        /// <summary>Waits (at most a few seconds) until the condition holds.</summary>
        protected static bool Until(Func<bool> condition, int milliseconds = 5000)
        {
            var clock = Stopwatch.StartNew();
            while (!condition())
            {
                if (clock.ElapsedMilliseconds > milliseconds)
                    return false;
                Thread.Sleep(10);
            }
            return true;
        }
    }

    /// <summary>Collects what a SampleGrabberCB callback receives.</summary>
    public sealed class Received
    {
        public readonly ConcurrentQueue<byte[]> Samples = new ConcurrentQueue<byte[]>();

        public bool SizeMismatch;

        public int Callback(byte[] frame, int size)
        {
            SizeMismatch |= frame.Length != size;
            Samples.Enqueue(frame);
            return 0;
        }
    }
}
