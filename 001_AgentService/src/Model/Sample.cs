using System;
using System.Collections.Generic;

namespace Agent_Service.Model
{
    /// <summary>
    /// Generic sample class.
    /// </summary>
    public class Sample
    {
        /// <summary>
        /// Future sample singleton.
        /// </summary>
        static Sample instance;

        /// <summary>
        /// Future sample strings list.
        /// </summary>
        List<string> items; 

        /// <summary>
        /// Initializes a new instance of the <see cref="Agent_Service.Model.Sample"/> class.
        /// </summary>
        protected Sample()
        {
            items = new List<string> {"Hello Agent"};
        }

        /// <summary>
        /// Gets the sample singleton.
        /// </summary>
        /// <returns>The sample singleton.</returns>
        public static Sample GetInstance()
        {
            if(instance == null)
                instance = new Sample();    
            return instance;
        }

        /// <summary>
        /// Gets the items.
        /// </summary>
        /// <returns>The items.</returns>
        public List<string> GetItems()
        {
            return items;
        }

        /// <summary>
        /// Gets the item.
        /// </summary>
        /// <returns>The item.</returns>
        /// <param name="index">Index.</param>
        public string GetItem(int index)
        {
            if(index >= items.Count) throw new ArgumentOutOfRangeException();
            return items[index];
        }

        /// <summary>
        /// Adds the item.
        /// </summary>
        /// <param name="item">Item.</param>
        public void AddItem(string item)
        {
            if(item == null) throw new ArgumentNullException();
            items.Add(item);
        }

        /// <summary>
        /// Updates the item.
        /// </summary>
        /// <param name="index">Index.</param>
        /// <param name="item">Item.</param>
        public void UpdateItem(int index, string item)
        {
            if(index >= items.Count) throw new ArgumentOutOfRangeException();
            if(item == null) throw new ArgumentNullException();
            items[index] = item;
        }

        /// <summary>
        /// Deletes the item.
        /// </summary>
        /// <param name="index">Index.</param>
        public void DeleteItem(int index)
        {
            if(index >= items.Count) throw new ArgumentOutOfRangeException();
            items.RemoveAt(index);
        }
    }
}
