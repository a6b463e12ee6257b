/*
 * Compares comms buffer objects by capacity, giving a non-generic IComparer that orders them from
 * smallest to largest.
 */
using System.Collections;

namespace IBM.WMQ
{
    internal class MQBufferPoolComparer : MQBase, IComparer
    {
        // SCCS info
        private const string sccsid = "@(#) lib/dotnet/pc/winnt/nmqi/MQCommsBufferPool.cs, dotnet, p701, p701-112-140304  1.1.1.4 10/08/31 12:51:17";

        public MQBufferPoolComparer()
        {
            TrConstructor(sccsid);
        }

        public int Compare(object objBuffer1, object objBuffer2)
        {
            // Each argument must be an MQCommsBufferImpl: another type fails the cast, and null
            // fails on the Capacity read.
            MQCommsBufferImpl buffer1 = (MQCommsBufferImpl)objBuffer1;
            MQCommsBufferImpl buffer2 = (MQCommsBufferImpl)objBuffer2;
            // Capacities 4096 and 8192 give a negative result, so the smaller buffer sorts first.
            return buffer1.Capacity.CompareTo(buffer2.Capacity);
        }
    }
}
