namespace Peldatia
{
	/// <summary>
	/// ความสัมพันธ์ ตัวเลข 23456789ABCDEFGHJKLMNPQRSTUVWXYZ
	/// </summary>	
	public partial class HardKeyConstants {
		public const string Int2ABC = "23456789ABCDEFGHJKLMNPQRSTUVWXYZ";
		/// <summary>
		/// ความยาว 90 byte
		/// </summary>		
		public const int MsgSize = 90;
		/// <summary>
		/// ความยาว ลายเซนต์ 100 ตัวอักษร
		/// </summary>		
		public const int SignSize = 100;
		/// <summary>
		/// นับจำนวน Black list
		/// </summary>		
		public const int BlackListCount = 1;
	}
}
