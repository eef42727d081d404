using System.Collections.Generic;
using System.Threading;

namespace System.MessagingCE
{
  /// <summary>
  /// A named message queue: every queue opened under one name shares the same messages. A
  /// message sent on the name raises DataOnQueueChanged, off the UI thread, on each reader that
  /// is still open; Receive takes the oldest message.
  /// </summary>
  public class DLLMessageQueue
  {
    private static Dictionary<string, Queue<byte[]>> queues = new Dictionary<string, Queue<byte[]>>();
    private static Dictionary<string, List<DLLMessageQueue>> readers = new Dictionary<string, List<DLLMessageQueue>>();

    private string mName;
    private Queue<byte[]> mQueue;
    private int mMaxMessageLength;

    public event EventHandler DataOnQueueChanged;

    public DLLMessageQueue(bool readAccess, string name, int maxMessageLength, int maxMessages)
    {
        mName = name;
        mMaxMessageLength = maxMessageLength;
        lock (queues)
        {
            if (!queues.ContainsKey(name))
            {
                queues[name] = new Queue<byte[]>();
                readers[name] = new List<DLLMessageQueue>();
            }
            mQueue = queues[name];
            if (readAccess)
            {
                readers[name].Add(this);
            }
        }
    }

    public void Send(Message msg)
    {
        byte[] bytes = msg.MessageBytes;
        if (bytes.Length > mMaxMessageLength)
        {
            throw new ArgumentException("Message longer than " + mMaxMessageLength + " bytes");
        }
        List<DLLMessageQueue> open;
        lock (queues)
        {
            mQueue.Enqueue(bytes);
            Monitor.PulseAll(queues);
            open = new List<DLLMessageQueue>(readers[mName]);
        }
        foreach (DLLMessageQueue reader in open)
        {
            ThreadPool.QueueUserWorkItem(delegate { reader.OnDataOnQueueChanged(); });
        }
    }

    private void OnDataOnQueueChanged()
    {
        EventHandler handler = DataOnQueueChanged;
        if (handler != null)
        {
            handler(this, EventArgs.Empty);
        }
    }

    /// <summary>
    /// Takes the oldest message into msg, waiting up to timeout milliseconds; false when none came.
    /// </summary>
    public bool Receive(Message msg, int timeout)
    {
        lock (queues)
        {
            DateTime end = DateTime.Now.AddMilliseconds(timeout);
            while (mQueue.Count == 0)
            {
                int left = (int)(end - DateTime.Now).TotalMilliseconds;
                if (left <= 0 || !Monitor.Wait(queues, left))
                {
                    return false;
                }
            }
            msg.MessageBytes = mQueue.Dequeue();
            return true;
        }
    }

    public void Close()
    {
        lock (queues)
        {
            readers[mName].Remove(this);
        }
    }
  }
}
