/*
 * Holds a caution level and comment; the parameterless constructor defaults to level None with an
 * empty comment.
 */
namespace Core.Model
{
	public class CautionModel
	{
		public CautionAlert CautionLevel { get; set; }
		public string CautionComment { get; set; }

		public CautionModel()
		{
			CautionLevel = CautionAlert.None;
			CautionComment = "";
		}

		public CautionModel(string comment, CautionAlert level)
		{
			this.CautionLevel = level;
			this.CautionComment = comment;
		}
	}
}
