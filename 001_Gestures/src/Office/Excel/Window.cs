/*
 * Wraps Excel window objects: Window exposes its View, and Windows looks up a single window
 * through its Item property.
 */
namespace Office.Excel
{
    public class Window : BaseObject
    {
        public Window(object obj)
        {
            Obj = obj;
        }
        /// <summary>
        /// 获取窗口的视图对象。
        /// </summary>
        public View View
        {
            get { return new View(this.GetProperty("View", null)); }
        }
    }

    public class Windows : BaseObject
    {
        public Windows(object obj)
        {
            Obj = obj;
        }
        /// <summary>
        /// The index is forwarded unchanged to Item, and each access returns a new Window wrapper.
        /// </summary>
        public Window this[object index]
        {
            get { return new Window(this.GetProperty("Item", new object[] { index })); }
        }

    }
}
