// Stand-in for the ThaiNationalIDCard library, which reads a Thai national ID card through the
// card reader; NuGet does not serve it. The card in the reader is the card file that the setting
// CARD_FILE names: key=value lines named as Personal's members, dates as yyyy-MM-dd. Its photo is
// the image file beside it with the same name and the extension .jpg. No card file, no card.
using System;
using System.Drawing;
using System.Globalization;
using System.IO;

namespace ThaiNationalIDCard
{
    public class Personal
    {
        public string Citizenid { get; set; }
        public DateTime Birthday { get; set; }
        public string Sex { get; set; }
        public string Th_Prefix { get; set; }
        public string Th_Firstname { get; set; }
        public string Th_Lastname { get; set; }
        public string En_Prefix { get; set; }
        public string En_Firstname { get; set; }
        public string En_Lastname { get; set; }
        public DateTime Issue { get; set; }
        public DateTime Expire { get; set; }
        public string Address { get; set; }
        public string addrHouseNo { get; set; }
        public string addrVillageNo { get; set; }
        public string addrLane { get; set; }
        public string addrRoad { get; set; }
        public string addrTambol { get; set; }
        public string addrAmphur { get; set; }
        public string addrProvince { get; set; }
        public Bitmap PhotoBitmap { get; set; }
    }

    public class ThaiIDCard
    {
        private const int NoError = 0;
        private const int NoCard = 1;
        private int errorCode = NoError;

        public int ErrorCode()
        {
            return errorCode;
        }

        // The card's data, with its photo when withPhoto is set; null when no card is in the reader.
        public Personal readAll(bool withPhoto)
        {
            string path = Environment.GetEnvironmentVariable("CARD_FILE");
            if (string.IsNullOrEmpty(path) || !File.Exists(path))
            {
                errorCode = NoCard;
                return null;
            }
            var personal = new Personal();
            foreach (string line in File.ReadAllLines(path))
            {
                int at = line.IndexOf('=');
                var member = at > 0 ? typeof(Personal).GetProperty(line.Substring(0, at)) : null;
                if (member == null) continue;
                string value = line.Substring(at + 1);
                if (member.PropertyType == typeof(DateTime))
                    member.SetValue(personal, DateTime.ParseExact(value, "yyyy-MM-dd", CultureInfo.InvariantCulture));
                else if (member.PropertyType == typeof(string))
                    member.SetValue(personal, value);
            }
            string photoPath = Path.ChangeExtension(path, ".jpg");
            if (withPhoto && File.Exists(photoPath))
            {
                using (var photo = Image.FromFile(photoPath))
                    personal.PhotoBitmap = new Bitmap(photo);
            }
            errorCode = NoError;
            return personal;
        }

        public Personal readAllPhoto()
        {
            return readAll(true);
        }
    }
}
