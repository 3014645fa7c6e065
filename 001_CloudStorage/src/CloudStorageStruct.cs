using System;

namespace CloudStorage {
	internal sealed class Equipment {
		public int Number;
		public string Code;
		public string Owner;
		public bool IsActive;
		public string Model;
		public string Location;
		public string SerialNumber;

		public Equipment(int number, string code, string owner, bool isActive, string model, string location, string serialNumber) {
			this.Number = number;
			Code = code;
			Owner = owner;
			IsActive = isActive;
			Model = model;
			Location = location;
			SerialNumber = serialNumber;
		}

		/// <summary>
		/// Omits Code and IsActive; number 3, model M, location L, serial S and owner O give "3:
		/// M(L, s/n: S, O)".
		/// </summary>
		public override string ToString() {
			return this.Number.ToString() + ": " + Model + "(" + Location + ", s/n: " + SerialNumber + ", " + Owner + ")";
		}

		/// <summary>
		/// Value equality over all seven fields, where strings compare by content; null or any
		/// non-Equipment object returns false.
		/// </summary>
		public override bool Equals(object obj) {
			Equipment other = obj as Equipment;
			if (other == null) return false;
			else return this.Number == other.Number && Code == other.Code && Owner == other.Owner && IsActive == other.IsActive && Model == other.Model && Location == other.Location && SerialNumber == other.SerialNumber;
		}

		/// <summary>
		/// XORs the hashes of the same seven fields Equals compares, so equal instances produce
		/// equal hash codes.
		/// </summary>
		public override int GetHashCode() {
			return this.Number.GetHashCode() ^ Code.GetHashCode() ^ Owner.GetHashCode() ^ IsActive.GetHashCode() ^ Model.GetHashCode() ^ Location.GetHashCode() ^ SerialNumber.GetHashCode();
		}
	}
}
namespace CloudStorage
{
	/// <summary>
	/// Event data pairing an integer value with an acceptance flag.
	/// </summary>
	internal sealed class EquipmentEventArgs : System.EventArgs
	{
		public int Value;
		public bool IsAccepted;
	}

}
