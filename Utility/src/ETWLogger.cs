/*
 * Publishes trace events through EventSource for bootup, tile, splat, frame, screen update and H5
 * read work, plus two memory events. Callers use the shared Log instance, and each method passes
 * its event ID and arguments to WriteEvent. A listener can pair each Start opcode with the Stop
 * opcode of the same task to time that work.
 */
using System.Diagnostics.Tracing;

namespace Utility
{
    /*
        Eventmarkers for new bootup, tile, and splat support
        */
    [EventSource(Name = "PELBEVO-General")]
    public sealed class ETWLogger : EventSource
    {
        /// <summary>
        /// Single shared instance; the constructor is private, so all events go through this one
        /// source.
        /// </summary>
        public static ETWLogger Log = new ETWLogger();

        private ETWLogger() { }

        /// <summary>
        /// Task numbers group each Start/Stop pair so tools can match them, and the Event
        /// attributes below refer to them.
        /// </summary>
        public class Tasks
        {
            public const EventTask Bootup = (EventTask)1;
            public const EventTask Tile = (EventTask)2;
            public const EventTask Splat = (EventTask)3;
            public const EventTask Frame = (EventTask)4;
            public const EventTask ScreenUpdate = (EventTask)5;
            public const EventTask H5Read = (EventTask)6;
        }

        // operation should be EQUAL to URL suffix for easy filtering
        [Event(1, Level = EventLevel.Informational, Opcode = EventOpcode.Start, Task = Tasks.Bootup)]
        public void StartBootup(string operation) { WriteEvent(1, operation); }

        /// <summary>
        /// The ID passed to WriteEvent must equal the ID in the Event attribute (here 2), as
        /// EventSource requires.
        /// </summary>
        [Event(2, Level = EventLevel.Informational, Opcode = EventOpcode.Stop, Task = Tasks.Bootup)]
        public void EndBootup(string operation) { WriteEvent(2, operation); }

        [Event(3, Level = EventLevel.Informational, Opcode = EventOpcode.Start, Task = Tasks.Tile)]
        public void StartTile() { WriteEvent(3); }

        [Event(4, Level = EventLevel.Informational, Opcode = EventOpcode.Stop, Task = Tasks.Tile)]
        public void EndTile() { WriteEvent(4); }

        /// <summary>
        /// Memory events have no task or opcode, so they are standalone markers rather than
        /// start/stop pairs.
        /// </summary>
        [Event(5, Level = EventLevel.Informational)]
        public void MemoryAcquire(int amount, int reused) { WriteEvent(5, amount, reused); }

        [Event(6, Level = EventLevel.Informational)]
        public void MemoryRelease(int amount) { WriteEvent(6, amount); }

        [Event(7, Level = EventLevel.Informational, Opcode = EventOpcode.Start, Task = Tasks.Splat)]
        public void StartSplat() { WriteEvent(7); }

        /// <summary>
        /// This Stop event carries a size argument that its Start lacks.
        /// </summary>
        [Event(8, Level = EventLevel.Informational, Opcode = EventOpcode.Stop, Task = Tasks.Splat)]
        public void EndSplat(int size) { WriteEvent(8, size); }

        [Event(9, Level = EventLevel.Informational, Opcode = EventOpcode.Start, Task = Tasks.Frame)]
        public void StartFrame(string operation) { WriteEvent(9, operation); }

        [Event(10, Level = EventLevel.Informational, Opcode = EventOpcode.Stop, Task = Tasks.Frame)]
        public void EndFrame(string operation) { WriteEvent(10, operation); }

        [Event(11, Level = EventLevel.Informational, Opcode = EventOpcode.Start, Task = Tasks.ScreenUpdate)]
        public void StartScreenUpdate() { WriteEvent(11); }

        [Event(12, Level = EventLevel.Informational, Opcode = EventOpcode.Stop, Task = Tasks.ScreenUpdate)]
        public void EndScreenUpdate() { WriteEvent(12); }

        [Event(13, Level = EventLevel.Informational, Opcode = EventOpcode.Start, Task = Tasks.H5Read)]
        public void StartH5Read(string dset) { WriteEvent(13, dset); }

        /// <summary>
        /// Stop repeats the dataset name from StartH5Read and adds the byte count.
        /// </summary>
        [Event(14, Level = EventLevel.Informational, Opcode = EventOpcode.Stop, Task = Tasks.H5Read)]
        public void EndH5Read(string dset, int bytes) { WriteEvent(14, dset, bytes); }
    }
}
