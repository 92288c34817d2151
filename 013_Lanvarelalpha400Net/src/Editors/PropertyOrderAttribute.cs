/*
 * Lets a property carry an integer display position, and sorts name/order pairs by it.
 * PropertyOrderPair.CompareTo orders by ascending order value and breaks ties with string.Compare
 * on the name, so ("B",1), ("A",2), ("A",1) sort as A1, B1, A2.
 */
using System;

namespace Lanvarel.alpha400Net.Editors
{
    [AttributeUsage(AttributeTargets.Property)]
    public class PropertyOrderAttribute : System.Attribute
    {
        private int _order;

        public PropertyOrderAttribute(int order)
        {
            _order = order;
        }

        public int Order { get { return _order; } }
    }

    public class PropertyOrderPair : IComparable
    {
        private int _order;
        private string _name;

        public string Name { get { return _name; } }

        public PropertyOrderPair(string name, int order)
        {
            _order = order;
            _name = name;
        }

        public int CompareTo(Object obj)
        {
            // Casting throws if obj is not a PropertyOrderPair, and dereferencing fails if obj is
            // null.
            int otherOrder = ((PropertyOrderPair)obj)._order;
            if (otherOrder == _order)
            {
                string otherName = ((PropertyOrderPair)obj)._name;
                return string.Compare(_name, otherName);
            }
            else if (otherOrder > _order)
            {
                return -1;
            }
            else
                return 1;
        }
    }
}
