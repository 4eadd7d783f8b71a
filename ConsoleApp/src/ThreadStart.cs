/*
 * Creates the component, advises comSink on its _IAPIEvents connection point, raises the process
 * priority and creates a task queue. It then queues one task per task_exec_counter slot, each
 * passed as an integer GCHandle to a TaskParams that pins the bytes of the current timestamp, then
 * the value 2, and calls AppRegister last.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.Text;

namespace ConsoleApp
{
    partial class Program
    {
        static void ThreadStart()
        {
            garlaRex = new BelraLio.API();
            comSink = new COMEventSink();
            comSink.garlaRex = garlaRex;

            //Listen to the COM events of the _IAPIEvents connection point
            IConnectionPointContainer icpc = (IConnectionPointContainer)garlaRex;
            Guid IID_IAPIEvents = typeof(BelraLio._IAPIEvents).GUID;
            // The sink is advised before any task is queued, so events raised by the workers
            // already have a sink; cookie identifies this connection for a later Unadvise.
            icpc.FindConnectionPoint(ref IID_IAPIEvents, out icp);
            icp.Advise(comSink, out cookie);

            garlaRex.SetCPUCoreAffinity("PRIORITY_HIGH:0");
            garlaRex.Echo("Press <Enter> for help");

            int hTaskQueue = garlaRex[4]; //CreateTaskQueueObject with 4 worker threads

            for (int id = 1; id <= task_exec_counter.Length; id++)
            {
                byte[] chars = Encoding.Default.GetBytes(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff"));
                TaskParams objTaskParams = new TaskParams();
                objTaskParams.id = id;
                // The pinned handle stops the garbage collector from moving chars, so ptrChars
                // stays a valid address until the handle is freed.
                objTaskParams.pinnedArray = GCHandle.Alloc(chars, GCHandleType.Pinned);
                objTaskParams.ptrChars = objTaskParams.pinnedArray.AddrOfPinnedObject();
                objTaskParams.pointer = objTaskParams.ptrChars.ToString("X");
                objTaskParams.sizeOfChars = chars.Length;
                // This normal GCHandle keeps objTaskParams alive while the queue holds only its
                // integer form.
                garlaRex.get_AddTask(hTaskQueue, (int)GCHandle.ToIntPtr(GCHandle.Alloc(objTaskParams)));
            }

            garlaRex.get_AddTask(hTaskQueue, 2); //The monitoring task
            garlaRex.AppRegister();
        }
    }
}
