/*
 * Wraps a Word font object and reads or writes its Animation setting as an integer, unboxing the
 * value read straight to int.
 */
namespace Office.Word
{
    public class Font : BaseObject
    {
        public Font(object obj)
        {
            Obj = obj;
        }
        /// <summary>
        /// 返回或设置Char对象的加亮（闪烁镶边）文本效果。
        ///  该效果是文档窗口在动态模式下，在选定文本周围显示闪烁的虚线区域。
        /// </summary>
        /// <value>获取或设置加亮（闪烁镶边）效果</value>
        public int Animation
        {
            get { return (int)this.GetProperty("Animation", null); }
            set { this.SetProperty("Animation", value); }
        }
    }
}
