namespace MelbeLia
{
    public sealed partial class DataGridViewTarget
    {
        /// <summary>
        /// Runs on the grid's thread and hands every queued message to the grid.
        /// </summary>
        private void SendMessagesToDataGridView()
        {
            while (_q.Count > 0)
            {
                LogMessage lm = _q.Dequeue();
                SendTheMessageToDataGridView(lm.Grid, lm.Message, lm.Rule);
            }
        }
    }
}
