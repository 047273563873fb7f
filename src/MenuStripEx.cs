/*
 * Wraps a popup menu whose items are inserted at positions the caller gives, and turns each click
 * into a MenuStripItemClicked event that carries the item's position and text. SetNotifyIcon
 * attaches the menu to a tray icon.
 */
using System;
using System.Windows.Forms;

namespace LanleRen
{
    public class MenuStripEx
    {
        private readonly ContextMenu m_objPopupMenu = new ContextMenu();

        public void AddMenuItem(int pos, string text)
        {
            System.Windows.Forms.MenuItem oMenuItem = new MenuItem(text, new EventHandler(MenuItem_Click));
            // The click event reports this stored position, while EnableItem indexes the live
            // collection. The two agree only while items keep the positions they were added at.
            oMenuItem.Tag = pos;
            m_objPopupMenu.MenuItems.Add(pos, oMenuItem);
        }

        public void EnableItem(int pos, bool isEnabled)
        {
            m_objPopupMenu.MenuItems[pos].Enabled = isEnabled;
        }

        public void ClearItems()
        {
            m_objPopupMenu.MenuItems.Clear();
        }

        private void MenuItem_Click(object sender, EventArgs e)
        {
            int iMenuItemPos = 0;
            string szMenuItemText = "";

            if (sender != null)
            {
                MenuItem objMenuItem = (MenuItem)sender;
                // Tag is always set to an int in AddMenuItem, so this unboxing cast holds for
                // every item made there.
                iMenuItemPos = (int)objMenuItem.Tag;
                szMenuItemText = objMenuItem.Text;

                MenuStripExEventArgs args = new MenuStripExEventArgs();
                args.MenuItemPos = iMenuItemPos;
                args.MenuItemText = szMenuItemText;

                // Raises nothing when no handler is subscribed.
                MenuStripItemClicked?.Invoke(this, args);
            }
        }

        public void SetNotifyIcon(NotifyIcon icon)
        {
            icon.ContextMenu = m_objPopupMenu;
        }
        
        public event MenuStripItemClickedEventHandler MenuStripItemClicked;
        public delegate void MenuStripItemClickedEventHandler(object sender, MenuStripExEventArgs e);

        public class MenuStripExEventArgs : EventArgs
        {
            private string m_szMenuText = "";
            public int MenuItemPos { get; set; }

            public string MenuItemText { 
                get { return m_szMenuText; } 
                set { m_szMenuText = value; } 
            }
        }
    }
}
