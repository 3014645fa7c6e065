/*
 * Holds a long, an int and nine text values with paired getters and setters. Reset returns every
 * field to its initial state, and the constructor starts from it.
 */
#pragma warning disable 1591

namespace CloudStorage
{
	using System;
	using System.Runtime.InteropServices;

	[ComVisible(false)]
	internal sealed partial class ItemDetailWriter : System.ICloneable {
		public ItemDetailWriter() {
			Reset();
		}
		/// <summary>
		/// Both numbers go back to 0 and each buffer is cleared in place, matching the field
		/// initializers, so a reset object reads the same as a new one.
		/// </summary>
		public void Reset() {
			this.longValue=0;
			intValue=0;
			this.text1.Clear();
			this.text2.Clear();
			this.text3.Clear();
			this.text4.Clear();
			this.text5.Clear();
			this.text6.Clear();
			this.text7.Clear();
			this.text8.Clear();
			this.text9.Clear();
		}
		public string GetText2() {
			return this.text2.GetText();
		}
		public void SetText2(string value) {
			this.text2.Set(value);
		}
		public string GetText3() {
			return this.text3.GetText();
		}
		public void SetText3(string value) {
			this.text3.Set(value);
		}
		public string GetText1() {
			return this.text1.GetText();
		}
		public void SetText1(string value) {
			this.text1.Set(value);
		}
		public string GetText4() {
			return this.text4.GetText();
		}
		public void SetText4(string value) {
			this.text4.Set(value);
		}
		public string GetText5() {
			return this.text5.GetText();
		}
		public void SetText5(string value) {
			this.text5.Set(value);
		}
		public string GetText6() {
			return this.text6.GetText();
		}
		public void SetText6(string value) {
			this.text6.Set(value);
		}
		public string GetText7() {
			return this.text7.GetText();
		}
		public void SetText7(string value) {
			this.text7.Set(value);
		}
		public string GetText8() {
			return this.text8.GetText();
		}
		public void SetText8(string value) {
			this.text8.Set(value);
		}
		public string GetText9() {
			return this.text9.GetText();
		}
		public void SetText9(string value) {
			this.text9.Set(value);
		}
		public long GetLongValue() {
			return this.longValue;
		}
		public void SetLongValue(long value) {
			this.longValue=value;
		}
		public int GetIntValue() {
			return this.intValue;
		}
		public void SetIntValue(int value) {
			this.intValue=value;
		}
		/// <summary>
		/// This is a shallow copy. longValue and intValue are copied by value and change
		/// independently afterwards. The nine TextBuffer2 references are shared, so SetText or
		/// Reset on the clone also alters the original's text.
		/// </summary>
		public Object Clone() {
			return this.MemberwiseClone();
		}
		/// <summary>
		/// Both default to 0, and no setter checks range, so any long or int is stored as given.
		/// </summary>
		private long longValue=0;
		private int intValue=0;
		private TextBuffer2 text1=new TextBuffer2();
		private TextBuffer2 text2=new TextBuffer2();
		private TextBuffer2 text3=new TextBuffer2();
		private TextBuffer2 text4=new TextBuffer2();
		private TextBuffer2 text5=new TextBuffer2();
		private TextBuffer2 text6=new TextBuffer2();
		private TextBuffer2 text7=new TextBuffer2();
		private TextBuffer2 text8=new TextBuffer2();
		private TextBuffer2 text9=new TextBuffer2();
	}
}
