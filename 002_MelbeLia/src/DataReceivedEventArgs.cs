/*
 * Wraps one received string for handlers; Data can only be set inside this class.
 */
namespace MelbeLia
{
    /// <summary>
    /// 收到資料時呼叫的事件參數
    /// </summary>
    public class DataReceivedEventArgs
    {
        public string Data { get; private set; }
        public DataReceivedEventArgs(string data)
        {
            Data = data;
        }
    }
}
