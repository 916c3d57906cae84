/*
 * Wraps an Excel application object held in Obj and reaches its members by name through the
 * inherited GetProperty, SetProperty and InvokeMember calls. Each object or collection property
 * builds a fresh wrapper around the returned value on every read, so no wrapper is cached.
 * get_Range splits a comma-separated address list into chunks of 30, requests a Range for each
 * chunk and folds the chunks together through Union.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace Office.Excel
{
    public class Application : BaseObject
    {
        /// <summary>
        /// Filled into each Union argument that get_Range does not use, so the 28 unused slots of
        /// the 30-parameter call are padded.
        /// </summary>
        object missing = System.Reflection.Missing.Value;

        public Application(object obj)
        {
            Obj = obj;
        }

        public Application()
        {
            // If this lookup returns null, Activator.CreateInstance throws ArgumentNullException
            // before Obj is set.
            Type type = ExcelAssembly.GetType("Excel.ApplicationClass");
            Obj = Activator.CreateInstance(type);
        }
        public void Quit() { this.InvokeMember("Quit", null); }
        public bool UserControl
        {
            // The returned value is unboxed straight to bool, so any non-bool result throws
            // InvalidCastException.
            get { return (bool)this.GetProperty("UserControl", null); }
            set { this.SetProperty("UserControl", value); }
        }

        #region 属性
        /// <summary>
        /// 菜单和工具栏的集合
        /// </summary>
        public CommandBars CommandBars
        {
            get { return new CommandBars(this.GetProperty("CommandBars", null)); }
        }

        /// <summary>
        /// 工作簿集合
        /// </summary>
        public Workbooks Workbooks
        {
            get { return new Workbooks(this.GetProperty("Workbooks", null)); }
        }
        /// <summary>
        /// 当前选定的对象，如单元格区域、图表等。
        /// 如果没有选定的对象，则该属性返回 Nothing。
        /// </summary>
        public Object Selection
        {
            get { return new Range(this.GetProperty("Selection", null)); }
        }

        /// <summary>
        /// Cell1 must be a string of comma-separated addresses, since the cast throws otherwise;
        /// Cell2 is sent unchanged with every chunk. Example: 65 addresses give chunks of 30, 30
        /// and 5, so there are three Range reads and two Union calls.
        /// </summary>
        public Range get_Range(Object Cell1, Object Cell2)
        {
            string cell = (string)Cell1;
            string[] cells = cell.Split(',');


            int counter = 0;
            StringBuilder sb = new StringBuilder();
            Range range = null;
            while (counter < cells.Length)
            {
                // Empties the builder so that each chunk starts without text from the previous
                // one.
                sb.Remove(0, sb.Length);
                for (int i = 0; i < 30 && counter + i < cells.Length; i++)
                {
                    sb.Append(cells[counter + i]);
                    sb.Append(",");
                }
                // Drops the comma left after the last piece. An empty Cell1 still splits into one
                // empty piece, so the builder always holds at least that comma here.
                sb.Remove(sb.Length - 1, 1);

                // The first chunk becomes the result. Each later chunk is joined to it by Union,
                // which gets the accumulated range's Obj, the new raw Range object and 28 missing
                // values.
                if (range == null)
                    range = new Range(this.GetProperty("Range", new Object[] { sb.ToString(), Cell2 }));
                else
                    range = Union(range.Obj,
                       this.GetProperty("Range", new Object[] { sb.ToString(), Cell2 }),
                        missing, missing, missing, missing, missing, missing, missing,
                        missing, missing, missing, missing, missing, missing, missing,
                        missing, missing, missing, missing, missing, missing, missing,
                        missing, missing, missing, missing, missing, missing, missing);

                // Steps by the chunk size. The inner loop's bound keeps the last, shorter chunk
                // inside the array.
                counter += 30;
            }
            return range;
        }
        #region Application

        /// <summary>
        /// 显示或隐藏应用程序窗口。 返回或设置 Boolean 值。
        /// True 将应用程序显示在 Microsoft Excel 窗口中。
        ///</summary>
        public bool Visible
        {
            get
            {
                return (bool)this.GetProperty("Visible", null);
            }
            set { this.SetProperty("Visible", value); }
        }

        /// <summary>
        ///  获取或设置Excel是否忽略一些警告和消息，返回或设置是否忽略警告和消息。
        /// </summary>
        public bool DisplayAlerts
        {
            get
            {
                return (bool)this.GetProperty("DisplayAlerts", null);
            }
            set { this.SetProperty("DisplayAlerts", value); }

        }

        /// <summary>
        ///  获取当前被激活的工作簿 
        /// </summary> 
        public Workbook ActiveWorkbook
        {
            get { return new Workbook(this.GetProperty("ActiveWorkbook", null)); }
        }

        /// <summary>
        ///  获取当前系统被激活的窗口 
        /// </summary> 
        public Window ActiveWindow
        {
            get { return new Window(GetProperty("ActiveWindow", null)); }
        }

        /// <summary>
        /// 返回包含多个单元格区域的 Range 对象。
        /// </summary>
        public Range Union(Object Arg1, Object Arg2,
            Object Arg3, Object Arg4, Object Arg5, Object Arg6, Object Arg7, Object Arg8, Object Arg9, Object Arg10,
            Object Arg11, Object Arg12, Object Arg13, Object Arg14, Object Arg15, Object Arg16, Object Arg17, Object Arg18, Object Arg19, Object Arg20,
            Object Arg21, Object Arg22, Object Arg23, Object Arg24, Object Arg25, Object Arg26, Object Arg27, Object Arg28, Object Arg29, Object Arg30)
        {
            string methodName = "Union";
            // Sends all 30 arguments as one array to the Union member and wraps whatever comes
            // back in a Range.
            return new Range(this.InvokeMember(methodName,new object[] {
            Arg1,Arg2,Arg3,Arg4,Arg5,Arg6,Arg7,Arg8,Arg9,Arg10
            ,Arg11,Arg12,Arg13,Arg14,Arg15,Arg16,Arg17,Arg18,Arg19,Arg20
            ,Arg21,Arg22,Arg23,Arg24,Arg25,Arg26,Arg27,Arg28,Arg29,Arg30}));
        }
        #endregion    

   
        #endregion
    }
}
