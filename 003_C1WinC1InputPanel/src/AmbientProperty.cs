/*
 * Gives a WinForms control a property value that it inherits from its ancestors. Until a value is
 * set explicitly, reads walk up the Parent chain. They take the first ancestor that exposes a
 * public property of the same name whose value converts to T, and otherwise fall back to the
 * default. Setting a value walks the descendant tree by reflection. Each descendant that has the
 * property but whose ShouldSerialize method reports no own value gets its OnAmbientChanged method
 * invoked. The owner's ParentChanged event starts the same walk from the owner itself, so moving
 * the control to a new parent refreshes the owner and its subtree. Enum values are matched by
 * name, even across different enum types.
 */
using System;
using System.Reflection;
using System.Windows.Forms;

namespace C1.Win.C1InputPanel
{
    internal class AmbientProperty<T>
    {
        private string _propertyName;
        private T _value;
        private T _defaultValue;
        private Control _owner;
        /// <summary>
        /// True only after SetValue; ResetValue clears it, and GetValue then reads from ancestors
        /// on every call instead of returning _value.
        /// </summary>
        private bool _set;
        private const BindingFlags flags =
            BindingFlags.Instance | 
            BindingFlags.Public | 
            BindingFlags.NonPublic;

        public AmbientProperty(Control owner, 
            string propertyName, T defaultValue)
        {
            _propertyName = propertyName;
            _value = _defaultValue = defaultValue;
            _owner = owner;
            // Moving the owner to a new parent re-runs the notification walk on the owner and all
            // its descendants.
            _owner.ParentChanged += this.OwnerParentChanged;
        }

        public void SetValue(T value)
        {
            _set = true;
            _value = value;
            // Only the children are notified, not the owner, because the owner now holds an
            // explicit value.
            SetOnChildren(_owner, _propertyName);
        }

        public T GetValue()
        {
            if (_set == false)
            {
                return GetFromParent(_owner, _propertyName, _defaultValue);
            }
            return _value;
        }

        /// <summary>
        /// Should properties of child controls be serialized
        /// or should only the _owner serialize it?
        /// </summary>
        public bool ShouldSerializeValue()
        {
            return _set;
        }

        public void ResetValue()
        {
            _set = false;
            _value = GetFromParent(_owner, _propertyName, _defaultValue);
        }

        void OwnerParentChanged(object sender, EventArgs e)
        {
            OnParentChanged(_owner, _propertyName);
        }

        static void SetOnChildren(Control control, string propertyName)
        {
            foreach (Control child in control.Controls)
            {
                OnParentChanged(child, propertyName);
            }
        }

        static void OnParentChanged(Control control, string propertyName)
        {
            Type type = control.GetType();

            // A control without the property is passed through: the walk still continues into its
            // children, so deeper descendants are reached.
            if (type.GetProperty(propertyName) == null)
            {
                SetOnChildren(control, propertyName);
                return;
            }

            MethodInfo mi = type.GetMethod(
                "ShouldSerialize" + propertyName, flags);
            if (mi != null)
            {
                // we are dealing with an ambient property from another instance;
                // should this instance also be reset to default?
                if ((mi.ReturnType == typeof(Boolean)) && !(Boolean)mi.Invoke(control, null))
                {
                    mi = type.GetMethod(
                        "OnAmbientChanged" + propertyName, flags);
                    if (mi != null)
                    {
                        mi.Invoke(control, null);
                    }
                }
            }
            SetOnChildren(control, propertyName);
        }

        static T GetFromParent(Control control, string propertyName, T defaultValue)
        {
            // The walk starts at the parent, so the owner's own property is never read back into
            // itself.
            control = control.Parent;
            for (; control != null; control = control.Parent)
            {
                PropertyInfo pi = control.GetType().GetProperty(propertyName);
                T value;
                if (pi != null && GetT(pi.GetValue(control, null), defaultValue, out value))
                {
                    return value;
                }
            }

            return defaultValue;
        }

        static bool GetT(object value, T defaultValue, out T returnValue)
        {
            returnValue = defaultValue;
            // Enum case, for example: an ancestor value named "Blue" in its own enum becomes
            // T.Blue if T defines that name. If no name matches, the method returns false and
            // GetFromParent moves on to the next ancestor.
            if (value != null && value.GetType().IsEnum && typeof(T).IsEnum)
            {
                string s = value.ToString();
                foreach (string test in Enum.GetNames(typeof(T)))
                {
                    if (s == test)
                    {
                        returnValue = (T)Enum.Parse(typeof(T), s);
                        return true;
                    }
                }
                return false;
            }
            else
            {
                // A failed cast is caught and reported as false, so the walk continues upward. A
                // null value casts successfully when T is a reference type and is returned as is.
                try
                {
                    returnValue = (T)value;
                    return true;
                }
                catch
                {
                    return false;
                }
            }
        }
    }
}
