/*
 * Holds four integers, two flags and five text values with paired getters and setters. Reset
 * restores their starting values, and the constructor calls it.
 */
#pragma warning disable 1591

namespace CloudStorage
{
	using System;
	using System.Runtime.InteropServices;

	[ComVisible(false)]
	internal sealed partial class LinkOptionsData : System.ICloneable {
		public LinkOptionsData() {
			this.Reset();
		}
		/// <summary>
		/// These values match the field initializers. int2 goes back to -1, int1, int3 and int4
		/// return to 0, and both flags return to false, so a reset object looks the same as a new
		/// one through its getters.
		/// </summary>
		public void Reset() {
			int1 = 0;
			flag1=false;
			this.int2=-1;
			this.flag2=false;
			this.int3=0;
			this.int4=0;
			this.text1.Clear();
			this.text2.Clear();
			this.text3.Clear();
			this.text4.Clear();
			this.text5.Clear();
		}
		public int GetInt1() {
			return this.int1;
		}
		public void SetInt1(int value) {
			this.int1 = value;
		}
		public string GetText1() {
			return this.text1.GetText();
		}
		public void SetText1(string value) {
			this.text1.Set(value);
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
		public bool GetFlag1() {
			return this.flag1;
		}
		public void SetFlag1(bool value) {
			this.flag1=value;
		}
		public int GetInt2() {
			return this.int2;
		}
		public void SetInt2(int value) {
			this.int2=value;
		}
		public bool GetFlag2() {
			return this.flag2;
		}
		public void SetFlag2(bool value) {
			this.flag2=value;
		}
		public string GetText4() {
			return this.text4.GetText();
		}
		public void SetText4(string value) {
			this.text4.Set(value);
		}
		public int GetInt3() {
			return this.int3;
		}
		public void SetInt3(int value) {
			this.int3=value;
		}
		public int GetInt4() {
			return this.int4;
		}
		public void SetInt4(int value) {
			this.int4=value;
		}
		public string GetText5() {
			return this.text5.GetText();
		}
		public void SetText5(string value) {
			this.text5.Set(value);
		}
		/// <summary>
		/// Integers and flags are copied by value. The five TextBuffer2 objects are shared, so
		/// changing text on the clone changes it on the original too.
		/// </summary>
		public Object Clone() {
			return this.MemberwiseClone();
		}
		private int int1=0;
		private bool flag1=false;
		/// <summary>
		/// This is the only field with a non-zero default, and Reset sets the same -1.
		/// </summary>
		private int int2=-1;
		private bool flag2=false;
		private int int3=0;
		private int int4=0;
		private TextBuffer2 text1=new TextBuffer2();
		private TextBuffer2 text2=new TextBuffer2();
		private TextBuffer2 text3=new TextBuffer2();
		private TextBuffer2 text4=new TextBuffer2();
		private TextBuffer2 text5=new TextBuffer2();
	}
}
