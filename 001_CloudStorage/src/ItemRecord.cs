#pragma warning disable 1591

namespace CloudStorage
{
	using System;
	using System.Runtime.InteropServices;

	[ComVisible(false)]
	internal sealed class ItemRecord : System.ICloneable
	{
		public ItemRecord() {
			// Reset also gives number -1; without this line the int field would start at 0.
			this.number=-1;
		}
		/// <summary>
		/// No argument reaches text3: first, second, fourth and fifth fill text1, text2, text4 and
		/// text5.
		/// </summary>
		public ItemRecord(string first,string second,int numberValue,string fourth,string fifth) {
			this.text1.S(first); 
			this.text2.S(second); 
			this.number=numberValue; 
			this.text4.S(fourth); 
			this.text5.S(fifth);
		}
		public void Reset() {
			this.text1.D(); 
			this.text2.D(); 
			this.text3.D(); 
			this.number=-1; 
			this.text4.D();
			this.text5.D();
		}
		public string GetText1() {
			return this.text1.K();
		}
		public string GetText2() {
			return this.text2.K();
		}
		public string GetText3() {
			return this.text3.K();
		}
		public int GetNumber() {
			return this.number;
		}
		public string GetText4() {
			return this.text4.K();
		}
		public string GetText5() {
			return this.text5.K();
		}
		public void SetText1(string value) {
			this.text1.S(value);
		}
		public void SetText2(string value) {
			this.text2.S(value);
		}
		public void SetText3(string value) {
			this.text3.S(value);
		}
		public void SetNumber(int value) {
			this.number=value;
		}
		public void SetText4(string value) {
			this.text4.S(value);
		}
		public void SetText5(string value) {
			this.text5.S(value);
		}
		public Object Clone() {
			// Shallow copy, so the clone shares the TextBuffer2 objects.
			return this.MemberwiseClone();
		}
		private TextBuffer2 text1=new TextBuffer2();
		private TextBuffer2 text2=new TextBuffer2();
		private TextBuffer2 text3=new TextBuffer2();
		private int number;
		private TextBuffer2 text4=new TextBuffer2();
		private TextBuffer2 text5=new TextBuffer2();
	} 
}
