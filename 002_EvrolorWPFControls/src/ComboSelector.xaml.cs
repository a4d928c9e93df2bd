/*
 * Lets the user pick one entry from MyItems through a combo box or by stepping with left and right
 * buttons that wrap around the list. SelectedIndex and SelectedItem are dependency properties kept
 * in step, because each one's setter and change callback assign the other. WPF ends that loop
 * because setting a property to the value it already holds fires no callback. FirstSkip leaves
 * index 0 out of the wrap-around.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;


namespace Evrolor.WPF.Controls
{
    public partial class ComboSelector : UserControl
    {
        #region Fields
        /// <summary>
        /// Its callback maps an assigned item to its position in MyItems, or to -1 when the item is
        /// null or not in the list.
        /// </summary>
        private static readonly DependencyProperty SelectedItemProperty =
            DependencyProperty.Register("SelectedItem", typeof(object), typeof(ComboSelector),
            new UIPropertyMetadata(null, SelectedItemChanged));

        private static readonly DependencyProperty SelectedIndexProperty =
            DependencyProperty.Register("SelectedIndex", typeof(int), typeof(ComboSelector),
            new UIPropertyMetadata(-1, SelectedIndexChanged));

        /// <summary>
        /// Stored as any sequence of objects; the MyItems property hands out a List copy of it.
        /// </summary>
        private static readonly DependencyProperty MyItemsProperty =
            DependencyProperty.Register("MyItems", typeof(IEnumerable<object>), typeof(ComboSelector),
            new UIPropertyMetadata(MyItemsChanged));

        public static readonly DependencyProperty FirstSkipProperty =
            DependencyProperty.Register("FirstSkip", typeof(Boolean), typeof(ComboSelector),
            new UIPropertyMetadata());
        #endregion

        /// <summary>
        /// Raised only for MyItems, from its setter and from MyItemsChanged.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;
        /// <summary>
        /// Raised with the selected item as sender and null event arguments.
        /// </summary>
        public event EventHandler ValueChanged;

        /// <summary>
        /// The root element's DataContext is the control itself, so the XAML bindings to MyItems
        /// and SelectedIndex resolve against these properties. The control itself keeps the
        /// DataContext inherited from its parent.
        /// </summary>
        public ComboSelector()
        {
            InitializeComponent();
            if (this.Content is FrameworkElement root)
                root.DataContext = this;
        }

        private static void MyItemsChanged(DependencyObject property, DependencyPropertyChangedEventArgs eventArgs)
        {
            var m = property as ComboSelector;
            // Raises what the setter raises, so a list that arrives through a binding or style is
            // announced too.
            m.PropertyChanged?.Invoke(m, new PropertyChangedEventArgs("MyItems"));
        }

        private static void SelectedItemChanged(DependencyObject property, DependencyPropertyChangedEventArgs args)
        {
            var m = property as ComboSelector;
            if (args.NewValue == null)
            {
                m.SelectedIndex = -1;
                return;
            }
            else
            {
                var item = args.NewValue;
                // Contains and IndexOf use each item's Equals, so for a duplicate entry the first
                // position wins.
                if (m.MyItems.Contains(args.NewValue))
                {
                    m.SelectedIndex = m.MyItems.IndexOf(item);
                    return;
                }
                else
                {
                    m.SelectedIndex = -1;
                    return;
                }
            }
        }

        /// <summary>
        /// Runs when SelectedIndex changes by any route, including a binding, and reassigns the
        /// value through the setter so SelectedItem follows it; the same value fires no second
        /// callback.
        /// </summary>
        private static void SelectedIndexChanged(DependencyObject property, DependencyPropertyChangedEventArgs args)
        {
            var m = property as ComboSelector;

            var num = (int)args.NewValue;

            // With no items, the index is kept as given and SelectedItem is not updated.
            if (m.MyItems.Count == 0)
                return;

            // SelectedIndex = -1 zuerst
            if (num == -1)
            {
                m.SelectedIndex = -1;
                return;
            }

            // Example with three items: 2 is kept and selects the last item, while 5 becomes -1,
            // which clears SelectedItem.
            if (m.MyItems.Count > num)
            {
                m.SelectedIndex = num;
                return;
            }
            else
            {
                m.SelectedIndex = -1;
                return;
            }

        }

        public List<object> MyItems
        {
            // A null value reads as an empty list, and ToList builds a new list on every read, so
            // changing the returned list leaves the stored sequence untouched.
            get { return ((IEnumerable<object>)GetValue(MyItemsProperty) ?? Enumerable.Empty<object>()).ToList(); }
            set
            {
                SetValue(MyItemsProperty, value);
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("MyItems"));
            }
        }

        public object SelectedItem
        {
            get { return GetValue(SelectedItemProperty); }
            set
            {
                // The comparison is by reference. SetValue already moves SelectedIndex through
                // SelectedItemChanged, and the next line sets that index again.
                if (GetValue(SelectedItemProperty) != value)
                {
                    SetValue(SelectedItemProperty, value);
                    SelectedIndex = MyItems.IndexOf(value);
                }
            }
        }

        public bool FirstSkip
        {
            get { return (bool)GetValue(FirstSkipProperty); }
            set { SetValue(FirstSkipProperty, value); }
        }

        public int SelectedIndex
        {
            get { return (int)GetValue(SelectedIndexProperty); }
            set
            {
                SetValue(SelectedIndexProperty, value);
                if (value == -1 || value >= MyItems.Count)
                    SelectedItem = null;
                else
                    SelectedItem = MyItems[value];
            }

        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
        }

        private void ComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            ValueChanging();
        }

        /// <summary>
        /// Steps one entry back and wraps to the last. Example with four items: 3 goes to 2, 0 and
        /// -1 go to 3, and with FirstSkip set 1 also goes to 3, passing over index 0.
        /// </summary>
        private void GoLeft_Click(object sender, RoutedEventArgs e)
        {
            if (SelectedIndex > 1)
            {
                SelectedIndex = SelectedIndex - 1;
                
            }
            else
            {
                if ((FirstSkip) && (SelectedIndex == 1))
                {
                    SelectedIndex = MyItems.Count - 1;
                    
                }
                else
                {
                    if (SelectedIndex > 0)
                    {
                        SelectedIndex = SelectedIndex - 1;
                        
                    }
                    else
                    {
                        SelectedIndex = MyItems.Count - 1;
                        
                    }
                }
            }
        }

        /// <summary>
        /// Steps one entry forward; from the last entry it wraps to 0, or to 1 with FirstSkip.
        /// Example with four items: 3 goes to 0 or 1, and -1 goes to 0.
        /// </summary>
        private void GoRight_Click(object sender, RoutedEventArgs e)
        {
            if (SelectedIndex < MyItems.Count - 1)
            {
                SelectedIndex = SelectedIndex + 1;
                
            }
            else
            {
                if (FirstSkip)
                {
                    SelectedIndex = 1;
                    
                }
                else
                {
                    SelectedIndex = 0;
                    
                }
            }
        }

        /// <summary>
        /// Handlers read the new value from the sender, because the event arguments are null.
        /// </summary>
        public void ValueChanging()
        {
            ValueChanged?.Invoke(SelectedItem, null);
        }

    }


}
