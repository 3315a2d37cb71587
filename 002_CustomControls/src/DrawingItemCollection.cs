/*
 * Keeps drawing items sorted by integer key and relays each item's change notification as one
 * collection event. Add subscribes to an item, Remove and Clear unsubscribe, and whenever an
 * active area item is added or reports a change, the other active areas are switched off.
 */
using System;
using System.Collections.Generic;

namespace CustomControls
{
    public class DrawingItemCollection : SortedDictionary<int, DrawingItem>
    {
        public event EventHandler PropertyChanged;

        /// <summary>
        /// Hides rather than overrides the base Add, so only calls typed as DrawingItemCollection
        /// run this; a duplicate key throws in base.Add before any subscription is made.
        /// </summary>
        public new void Add(int key, DrawingItem value)
        {
            if (value == null)
            {
                throw new ArgumentNullException("value");
            }
            base.Add(key, value);
            this.AddOrChangeArea(value);
            value.PropertyChanged += new EventHandler(this.value_PropertyChanged);
        }

        public new void Remove(int key)
        {
            if (!this.ContainsKey(key))
            {
                throw new ArgumentOutOfRangeException("key");
            }

            // A new delegate to the same method and target compares equal, so this detaches the
            // handler attached in Add.
            this[key].PropertyChanged -= new EventHandler(this.value_PropertyChanged);
            base.Remove(key);
        }

        public new void Clear()
        {
            foreach (DrawingItem value in this.Values)
            {
                value.PropertyChanged -= new EventHandler(this.value_PropertyChanged);
            }
            base.Clear();
        }

        protected virtual void OnPropertyChanged(EventArgs e) => this.PropertyChanged?.Invoke(this, e);

        private void value_PropertyChanged(object sender, EventArgs e)
        {
            this.AddOrChangeArea(sender as DrawingItem);
            this.OnPropertyChanged(e);
        }

        private bool IsArea(DrawingItem value, out AreaDrawer area)
        {
            if (value != null && value.Type == DrawingType.Area)
            {
                area = value as AreaDrawer;
                return true;
            }
            area = null;
            return false;
        }

        private void AddOrChangeArea(DrawingItem value)
        {
            AreaDrawer target;
            if (!this.IsArea(value, out target) || !target.Active) return;

            foreach (DrawingItem value2 in this.Values)
            {
                AreaDrawer area; // キャストした結果AreaDrawer でなければスキップ
                if (!this.IsArea(value2, out area) || !area.Active || target.Equals(area))
                {
                    continue;
                }
                // Events are off while deactivating, so that area raises nothing and this handler
                // is not re-entered for it.
                area.EnableEvent = false;
                area.Active = false;
                area.EnableEvent = true;
            }
        }
    }
}
