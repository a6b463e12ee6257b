// Stand-in for the queue manager server that the IBM.WMQ client classes reach: one queue manager,
// named on the command line, listening on 127.0.0.1 (port 1414 by default), with the local queues of
// queues.def beside it. Messages live in memory, first in first out. Each MQI call of the client is
// one request (a verb and its arguments) and one reply (a reason code, then the call's results).
// Usage: QueueManager NAME [PORT] [DEFINITIONS]
using System.Net;
using System.Net.Sockets;
using System.Text.RegularExpressions;

/// <summary>
/// Keeps no message or correlation identifier, so a get here takes the message at the front of the
/// list, whereas MQGET can pick a message by those identifiers.
/// </summary>
class Message
{
    public string Format;
    public int CharacterSet, Encoding, Persistence, BackoutCount;
    public byte[] Data;
}

class Queue
{
    public string Name, BackoutQueue = "";
    public int BackoutThreshold, OpenInputCount;
    public bool PutInhibited, GetInhibited;
    /// <summary>
    /// Held only in this process's memory, so every message, persistent ones included, is lost when
    /// it ends, whereas a queue manager keeps persistent messages over a restart.
    /// </summary>
    public LinkedList<Message> Messages = new();
}

class UnitOfWork
{
    public List<(Queue Queue, Message Message)> Puts = new(), Gets = new();
}

class MQError : Exception
{
    public int Reason;
    public MQError(int reason) { Reason = reason; }
}

static class Program
{
    const int MQOO_INPUT = 0x7, MQOO_OUTPUT = 0x10, MQOO_INQUIRE = 0x20, MQOO_SET = 0x40;
    const int MQGMO_SYNCPOINT = 0x2, MQGMO_SYNCPOINT_IF_PERSISTENT = 0x1000, MQPMO_SYNCPOINT = 0x2;
    const int CharacterSet = 819;

    static readonly object Lock = new();
    static readonly Dictionary<string, Queue> Queues = new();
    static readonly Dictionary<string, UnitOfWork> InDoubt = new();
    static string name, deadQueue = "";

    static void Main(string[] args)
    {
        name = args.Length > 0 ? args[0] : "QM1";
        int port = args.Length > 1 ? int.Parse(args[1]) : 1414;
        string definitions = args.Length > 2 ? args[2] : Path.Combine(AppContext.BaseDirectory, "queues.def");
        foreach (string line in File.ReadAllLines(definitions))
        {
            var attributes = Regex.Matches(line, @"(\w+)\(([^)]*)\)").ToDictionary(m => m.Groups[1].Value.ToUpper(), m => m.Groups[2].Value.Trim());
            if (line.StartsWith("ALTER QMGR", StringComparison.OrdinalIgnoreCase))
                deadQueue = attributes.GetValueOrDefault("DEADQ", "");
            else if (attributes.TryGetValue("QLOCAL", out string queueName))
                Queues[queueName] = new Queue
                {
                    Name = queueName,
                    BackoutThreshold = int.Parse(attributes.GetValueOrDefault("BOTHRESH", "0")),
                    BackoutQueue = attributes.GetValueOrDefault("BOQNAME", ""),
                    PutInhibited = attributes.GetValueOrDefault("PUT", "") == "DISABLED",
                    GetInhibited = attributes.GetValueOrDefault("GET", "") == "DISABLED",
                };
        }
        var listener = new TcpListener(IPAddress.Loopback, port);
        listener.Start();
        Console.WriteLine($"Queue manager {name} on 127.0.0.1:{port}, {Queues.Count} queues");
        while (true)
        {
            TcpClient client = listener.AcceptTcpClient();
            new Thread(() => Serve(client)) { IsBackground = true }.Start();
        }
    }

    static void Serve(TcpClient client)
    {
        var handles = new Dictionary<int, (Queue Queue, int Options)>();
        var unit = new UnitOfWork();
        using var stream = client.GetStream();
        var reader = new BinaryReader(stream);
        var writer = new BinaryWriter(new BufferedStream(stream));
        bool disconnected = false;
        try
        {
            while (!disconnected)
            {
                string verb = reader.ReadString();
                var reply = new MemoryStream();
                var results = new BinaryWriter(reply);
                int reason = 0;
                try
                {
                    disconnected = Call(verb, reader, results, handles, ref unit, client.Client);
                }
                catch (MQError e)
                {
                    reason = e.Reason;
                }
                writer.Write(reason);
                if (reason == 0)
                    writer.Write(reply.ToArray());
                writer.Flush();
            }
        }
        catch (IOException)
        {
            lock (Lock) Backout(unit);
        }
        finally
        {
            lock (Lock)
                foreach (var open in handles.Values)
                    if ((open.Options & MQOO_INPUT) != 0)
                        open.Queue.OpenInputCount--;
            client.Close();
        }
    }

    static (Queue Queue, int Options) Handle(Dictionary<int, (Queue, int)> handles, int handle, int needed, int reason)
    {
        if (!handles.TryGetValue(handle, out var open))
            throw new MQError(2019); // MQRC_HOBJ_ERROR
        if (needed != 0 && (open.Item2 & needed) == 0)
            throw new MQError(reason);
        return open;
    }

    /// <summary>Reads the arguments of one call, does it and writes its results; true after DISC.
    /// A waiting get ends with IOException when the client's connection closes.</summary>
    static bool Call(string verb, BinaryReader r, BinaryWriter w, Dictionary<int, (Queue Queue, int Options)> handles, ref UnitOfWork unit, Socket client)
    {
        lock (Lock)
        {
            switch (verb)
            {
                case "CONN":
                {
                    string queueManager = r.ReadString();
                    r.ReadString(); // channel: any server-connection channel is accepted
                    if (queueManager.Trim().Length > 0 && queueManager.Trim() != name)
                        throw new MQError(2058); // MQRC_Q_MGR_NAME_ERROR
                    w.Write(CharacterSet);
                    return false;
                }
                case "OPEN":
                {
                    string queueName = r.ReadString();
                    int options = r.ReadInt32();
                    if (!Queues.TryGetValue(queueName, out Queue queue))
                        throw new MQError(2085); // MQRC_UNKNOWN_OBJECT_NAME
                    int handle = handles.Count == 0 ? 1 : handles.Keys.Max() + 1;
                    handles[handle] = (queue, options);
                    // Every input open is only counted here, whereas a queue manager refuses an
                    // input open that conflicts with an exclusive one, with MQRC_OBJECT_IN_USE.
                    if ((options & MQOO_INPUT) != 0)
                        queue.OpenInputCount++;
                    w.Write(handle);
                    return false;
                }
                case "CLOSE":
                {
                    var open = Handle(handles, r.ReadInt32(), 0, 0);
                    handles.Remove(handles.First(h => h.Value == open).Key);
                    if ((open.Options & MQOO_INPUT) != 0)
                        open.Queue.OpenInputCount--;
                    return false;
                }
                case "PUT":
                {
                    int handle = r.ReadInt32(), options = r.ReadInt32();
                    var message = new Message { Format = r.ReadString(), CharacterSet = r.ReadInt32(), Encoding = r.ReadInt32(), Persistence = r.ReadInt32() };
                    message.Data = r.ReadBytes(r.ReadInt32());
                    if (message.Persistence == 2)
                        message.Persistence = 0; // as queue definition: not persistent
                    Queue queue = Handle(handles, handle, MQOO_OUTPUT, 2039).Queue; // MQRC_NOT_OPEN_FOR_OUTPUT
                    // No maximum depth or message length is checked, whereas a queue manager
                    // rejects such puts with MQRC_Q_FULL or MQRC_MSG_TOO_BIG_FOR_Q.
                    if (queue.PutInhibited)
                        throw new MQError(2051); // MQRC_PUT_INHIBITED
                    if ((options & MQPMO_SYNCPOINT) != 0)
                        unit.Puts.Add((queue, message));
                    else
                        Enqueue(queue, message);
                    return false;
                }
                case "GET":
                {
                    int handle = r.ReadInt32(), options = r.ReadInt32(), wait = r.ReadInt32();
                    Queue queue = Handle(handles, handle, MQOO_INPUT, 2037).Queue; // MQRC_NOT_OPEN_FOR_INPUT
                    DateTime deadline = DateTime.UtcNow.AddMilliseconds(Math.Max(wait, 0));
                    while (true)
                    {
                        if (queue.GetInhibited)
                            throw new MQError(2016); // MQRC_GET_INHIBITED
                        // A client that has gone while it waits takes nothing: the message stays.
                        if (client.Poll(0, SelectMode.SelectRead) && client.Available == 0)
                            throw new IOException("client gone");
                        if (queue.Messages.Count > 0)
                            break;
                        int remaining = (int)(deadline - DateTime.UtcNow).TotalMilliseconds;
                        if (wait != -1 && remaining <= 0)
                            throw new MQError(2033); // MQRC_NO_MSG_AVAILABLE
                        Monitor.Wait(Lock, wait == -1 ? 200 : Math.Min(remaining, 200));
                    }
                    Message message = queue.Messages.First.Value;
                    queue.Messages.RemoveFirst();
                    // Only the two syncpoint bits of the options are read; browse and match
                    // options are ignored, so every get here removes the message, where MQGET can
                    // also browse without removing.
                    if ((options & MQGMO_SYNCPOINT) != 0 || ((options & MQGMO_SYNCPOINT_IF_PERSISTENT) != 0 && message.Persistence == 1))
                        unit.Gets.Add((queue, message));
                    w.Write(message.Format);
                    w.Write(message.CharacterSet);
                    w.Write(message.Encoding);
                    w.Write(message.Persistence);
                    w.Write(message.BackoutCount);
                    w.Write(message.Data.Length);
                    w.Write(message.Data);
                    return false;
                }
                case "INQ":
                case "SET":
                {
                    int handle = r.ReadInt32();
                    int[] selectors = new int[r.ReadInt32()];
                    for (int i = 0; i < selectors.Length; i++)
                        selectors[i] = r.ReadInt32();
                    int[] values = verb == "SET" ? selectors.Select(s => r.ReadInt32()).ToArray() : null;
                    if (verb == "SET")
                        Set(Handle(handles, handle, MQOO_SET, 2040).Queue, selectors, values); // MQRC_NOT_OPEN_FOR_SET
                    else
                        Inquire(handle == -1 ? null : Handle(handles, handle, MQOO_INQUIRE, 2038).Queue, selectors, w); // MQRC_NOT_OPEN_FOR_INQUIRE
                    return false;
                }
                case "CMIT":
                    Commit(unit);
                    unit = new UnitOfWork();
                    return false;
                case "BACK":
                    Backout(unit);
                    unit = new UnitOfWork();
                    return false;
                case "DISC":
                    Commit(unit);
                    unit = new UnitOfWork();
                    return true;
                case "PREP":
                    InDoubt[r.ReadString()] = unit;
                    unit = new UnitOfWork();
                    return false;
                case "RSLV":
                {
                    string xid = r.ReadString();
                    bool commit = r.ReadBoolean();
                    if (!InDoubt.Remove(xid, out UnitOfWork inDoubt))
                        throw new MQError(2195); // MQRC_UNEXPECTED_ERROR: no such unit
                    if (commit)
                        Commit(inDoubt);
                    else
                        Backout(inDoubt);
                    return false;
                }
                case "RECOVER":
                    w.Write(InDoubt.Count);
                    foreach (string xid in InDoubt.Keys)
                        w.Write(xid);
                    return false;
                default:
                    throw new IOException("unknown call " + verb);
            }
        }
    }

    static void Inquire(Queue queue, int[] selectors, BinaryWriter w)
    {
        foreach (int selector in selectors)
        {
            // Only these six selectors are answered, the dead-letter queue name only for handle
            // -1; any other gives MQRC_SELECTOR_ERROR here, whereas MQINQ answers many more
            // attributes.
            object value = (queue, selector) switch
            {
                (null, 2006) => deadQueue,              // MQCA_DEAD_LETTER_Q_NAME
                (not null, 22) => queue.BackoutThreshold, // MQIA_BACKOUT_THRESHOLD
                (not null, 2019) => queue.BackoutQueue,   // MQCA_BACKOUT_REQ_Q_NAME
                (not null, 17) => queue.OpenInputCount,   // MQIA_OPEN_INPUT_COUNT
                (not null, 10) => queue.PutInhibited ? 1 : 0, // MQIA_INHIBIT_PUT
                (not null, 9) => queue.GetInhibited ? 1 : 0,  // MQIA_INHIBIT_GET
                _ => throw new MQError(2067),           // MQRC_SELECTOR_ERROR
            };
            w.Write(value is int);
            if (value is int number)
                w.Write(number);
            else
                w.Write((string)value);
        }
    }

    static void Set(Queue queue, int[] selectors, int[] values)
    {
        for (int i = 0; i < selectors.Length; i++)
        {
            // Only the put and get inhibit selectors can be set; any other gives
            // MQRC_SELECTOR_ERROR here, whereas MQSET also accepts the trigger attributes.
            if (selectors[i] == 10)
                queue.PutInhibited = values[i] == 1;
            else if (selectors[i] == 9)
                queue.GetInhibited = values[i] == 1;
            else
                throw new MQError(2067);
        }
    }

    static void Enqueue(Queue queue, Message message)
    {
        queue.Messages.AddLast(message);
        Monitor.PulseAll(Lock);
    }

    static void Commit(UnitOfWork unit)
    {
        foreach (var put in unit.Puts)
            Enqueue(put.Queue, put.Message);
    }

    /// <summary>Drops the unit's puts and puts its gets back in front, their backout count raised.</summary>
    static void Backout(UnitOfWork unit)
    {
        for (int i = unit.Gets.Count - 1; i >= 0; i--)
        {
            unit.Gets[i].Message.BackoutCount++;
            unit.Gets[i].Queue.Messages.AddFirst(unit.Gets[i].Message);
        }
        Monitor.PulseAll(Lock);
    }
}
