/*
 * Plain holder for a message's byte payload and an alert flag; the parameterless constructor
 * leaves the bytes null. ImageViewer hands an empty instance to the queue's Receive and then reads
 * MessageBytes.
 */
namespace System.MessagingCE
{
  public class Message
  {

    private byte[] mBytes;
    private bool mIsAlert = false;

    #region Constructors
    public Message()
        : this(null, false)
    {
    }

    public Message(byte[] bytes)
        : this(bytes, false)
    {
    }

    public Message(byte[] bytes, bool isAlert)
    {
        mBytes = bytes;
        mIsAlert = isAlert;
    }
    #endregion

    #region Properties
    public bool IsAlert
    {
        get
        {
            return this.mIsAlert;
        }
        set
        {
            this.mIsAlert = value;
        }
    }

    public virtual byte[] MessageBytes
    {
        get
        {
            // Returns the stored array itself, not a copy.
            return this.mBytes;
        }
        set
        {
            this.mBytes = value;
        }
    }
    #endregion

  }
}
