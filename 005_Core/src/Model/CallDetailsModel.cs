using System;
using System.Drawing;
using System.Windows.Forms;

namespace Core.Model
{
	public class CallDetailsModel
	{
		private const string _splitter = "~";
		public string Name { get; set; }
		public string Number { get; set; }
		public string Location { get; set; }
		public string Comment { get; set; }

		public CautionModel CautionDetails { get; set; }
		public DispositionModel SelectedDisposition { get; set; }

		public GenderType Gender { get; set; }

		public bool DetailsSet { get; set; }

		private string[] _splitterArray = { _splitter };

		/// <summary>
		/// A comment string needs at least nine "~"-separated fields. Field 0 holds the padded
		/// display text and is skipped. Shorter input falls back to empty details with DetailsSet
		/// false.
		/// </summary>
		public CallDetailsModel(string vxComment)
		{
			string[] temps = vxComment.Split(_splitterArray, StringSplitOptions.None);
			if (temps.Length > 8)
			{
				Name = temps[1].Trim();
				Location = temps[2].Trim();
				Comment = temps[3].Trim();
				Number = temps[4].Trim();
				int parseResult;
				// Strips the "D" prefix that BrabevexFormat writes before the disposition ID. An
				// unparsable value gives ID 0.
				if (int.TryParse(temps[5].Trim().Replace("D",""), out parseResult))
					SelectedDisposition = new DispositionModel(Guid.Empty, parseResult);
				else
					SelectedDisposition = new DispositionModel(Guid.Empty, 0);
				CautionDetails = new CautionModel();
				CautionDetails.CautionComment = temps[6].Trim();
				CautionAlert cAlert;
				// Enum.TryParse accepts the numeric values BrabevexFormat writes. If parsing fails,
				// the level stays None from the CautionModel constructor.
				if (Enum.TryParse(temps[7].Trim(), out cAlert))
					CautionDetails.CautionLevel = cAlert;
				GenderType gType;
				// If parsing fails, Gender keeps the enum's default value rather than being set
				// here.
				if (Enum.TryParse(temps[8].Trim(), out gType))
					Gender = gType;

				DetailsSet = true;
			}
			else
				InitParams();
		}

		/// <summary>
		/// CautionDetails and SelectedDisposition stay null here, so they must be set before
		/// calling BrabevexFormat.
		/// </summary>
		public CallDetailsModel(string name, string number, string location, string comment)
		{
			Name = name;
			Number = number;
			Location = location;
			Comment = comment;

			DetailsSet = true;
		}

		public CallDetailsModel()
		{
			InitParams();
		}

		private void InitParams()
		{
			Name = "";
			Number = "";
			Location = "";
			Comment = "";
			SelectedDisposition = new DispositionModel();
			CautionDetails = new CautionModel();
			Gender = GenderType.Unknown;

			DetailsSet = false;
		}

		public string BrabevexFormat()
		{
			string lineText = AddPadding(Name);
			string lineText2 = AddPadding(Location);
			string lineText3 = AddPadding(Comment, true);

			string allLines = lineText + lineText2 + lineText3; 

			// The field order must match the indexes read by the string constructor: display text,
			// name, location, comment, number, D-prefixed disposition, caution comment, caution
			// level, gender.
			string callDetailsText = string.Format("{0}{1}{2}{3}{4}{5}{6}{7}{8}{9}D{10}{11}{12}{13}{14}{15}{16}", allLines, _splitter, Name, _splitter, 
				Location, _splitter, Comment, _splitter, Number, _splitter, SelectedDisposition.ID,
				_splitter, CautionDetails.CautionComment, _splitter, (int)CautionDetails.CautionLevel, _splitter, (int)Gender);
			return callDetailsText;
		}

		/// <summary>
		/// Lines other than the last are padded with spaces to at least 155 px, or until a space
		/// no longer widens the text (Mono does not measure trailing spaces). Every line is then
		/// trimmed one character at a time until it fits within 155 px.
		/// </summary>
		public string AddPadding(string text, bool lastLine = false)
		{
			System.Drawing.Font font = new System.Drawing.Font("Trebuchet MS font", 12);
			Size sizeText = TextRenderer.MeasureText(text, font);
			int boxSize = 155;

			if (!lastLine)
				while (sizeText.Width < boxSize)
				{
					text += " ";
					int width = sizeText.Width;
					sizeText = TextRenderer.MeasureText(text, font);
					if (sizeText.Width == width)
						break;
				}

			while (sizeText.Width > boxSize)
			{
				text = text.Substring(0, text.Length - 1);
				sizeText = TextRenderer.MeasureText(text, font);
			}
			return text;
		}
	}
}
