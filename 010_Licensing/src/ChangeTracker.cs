/*
 * Collects each visited property bag into a list after calling l(true) on it as a ChangeState, so
 * visiting anything else throws.
 */
namespace Licensing
{
    internal class ChangeTracker : IValueVisitor
    {
        public void Visit(IPropertyBag item)
        {
            ((ChangeState)item).l(true);
            this.items.Add(item);
            this.count++;
        }

        internal ItemList<IPropertyBag> GetItems()
        {
            ItemList<IPropertyBag> ret = this.items;
            return ret;
        }

        /// <summary>
        /// Hands over the collected list and starts an empty one, unlike GetItems, which returns
        /// the live list.
        /// </summary>
        internal ItemList<IPropertyBag> DrainItems()
        {
            ItemList<IPropertyBag> ret = this.items;
            this.items = new ItemList<IPropertyBag>();
            ItemList<IPropertyBag> result = ret;
            return result;
        }

        private ItemList<IPropertyBag> items = new ItemList<IPropertyBag>();

        private int count = 0;
    }
}
