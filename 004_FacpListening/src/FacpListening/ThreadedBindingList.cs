/*
 * A binding list that raises its change and adding-new notifications through the synchronization
 * context of the thread that created it, so bound controls receive them on that thread. It also
 * finds FACPEvent items by their CktID and DevID pair.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Xml.Serialization;
using System.Runtime.Serialization;
using System.Threading;

namespace FacpListening
{
   /// <summary>
   /// A custom BindingList class which utilizes a
   /// SynchronizationContext to achieve thread saftey.
   /// </summary>
   [Serializable]
   public class ThreadedBindingList<T> : BindingList<T>
   {
      /// <summary>
      /// Captured when the list is constructed. When it is null, events are raised on the calling
      /// thread; otherwise Send blocks the caller until the handler has finished.
      /// </summary>
      SynchronizationContext ctx = SynchronizationContext.Current;

      [XmlIgnore]
      protected override bool SupportsSearchingCore { get { return true; } }

      [XmlIgnore]
      public string CountString { get { return this.Count.ToString(); } }

      protected override void OnAddingNew(AddingNewEventArgs e)
      {
         if (ctx == null)
            BaseAddingNew(e);
         else
            ctx.Send(delegate { BaseAddingNew(e); }, null);
      }
      private void BaseAddingNew(AddingNewEventArgs e) { base.OnAddingNew(e); }

      /// <summary>
      /// The prop argument is ignored. The key must be a KeyValuePair&lt;int,int&gt; holding a
      /// CktID and a DevID, and the result is the index of the first item matching both, or -1 if
      /// none does.
      /// </summary>
      protected override int FindCore(PropertyDescriptor prop, object key)
      {
         for (int i = 0; i < this.Count; i++)
         {
            if ((this.Items[i] as FACPEvent).CktID == ((KeyValuePair<int, int>)key).Key)
            {
               if ((this.Items[i] as FACPEvent).DevID == ((KeyValuePair<int, int>)key).Value)
               {
                  return i;
               }
            }
         }

         return -1;
      }

      protected override void OnListChanged(ListChangedEventArgs e)
      {
         if (ctx == null)
            BaseListChanged(e);
         else
            ctx.Send(delegate { BaseListChanged(e); }, null);
      }
      private void BaseListChanged(ListChangedEventArgs e) { base.OnListChanged(e); }

      /// <summary>
      /// Remove the first instance of the given (CktID, DevID) combination from the list.
      /// </summary>
      public void RemoveCktDev(int Ckt, int Dev)
      {
         int index = FindCore(null, new KeyValuePair<int,int>(Ckt, Dev));

         if (index != -1)
            this.RemoveAt(index);
      }

      [OnDeserialized]
      private void OnDeserialized(StreamingContext context)
      {
         // Each item is set back at its own index from a copy, so SetItem and its change
         // notification run once for every item after deserialization.
         List<T> copy = new List<T>(this.Items);
         int i = 0;
         foreach (T item in copy)
         {
            this.SetItem(i++, item);
         }
      }
   }
}
