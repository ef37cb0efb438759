// Stand-in for the face-encoding process that ImageRecognitionManager.GenerateEncodings runs by name
// (ImageRecognition_GenerateFaceEncodings): no face-recognition engine is part of the project or can be had here.
// A plain stand-in, not face recognition: for each recognition image without an encoding it reads the image file
// and stores its size and mean grey level as the encoding, or the reason it could not, as the image's last error.
using System;
using System.Data;
using System.Drawing;
using OBRIVIA.Data;
using OBRIVIA.Processing;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Stubs.ImageRecognition
{
    public static class FaceEncodings
    {
        public static bool GenerateFaceEncodings(ProcessManager.ProcessHelper Ret)
        {
            DataManager dm = Ret.ConfToken.GetDataManager("DataConnectionString");
            DataTable images = dm.DataTable("select IDENTIFIER, IMG_PATH from DSYS_IMAGES where coalesce(Face_encoding, '') = ''") ?? throw dm.LastException;
            foreach (DataRow image in images.Rows)
            {
                string encoding = null;
                string error = null;
                try
                {
                    using (var bitmap = new Bitmap(Ret.ConfToken.MapImagePath(image["IMG_PATH"].ToString())))
                    {
                        encoding = bitmap.Width + "x" + bitmap.Height + ":" + MeanGrey(bitmap);
                    }
                }
                catch (Exception e)
                {
                    error = e.Message;
                }
                dm.ExecuteSql("update DSYS_IMAGES set Face_encoding = @Encoding, IMG_ERROR_LAST = @Error where IDENTIFIER = @Id",
                    new BaseCollection { { "@Encoding", encoding }, { "@Error", error }, { "@Id", image["IDENTIFIER"] } });
            }
            return true;
        }

        private static int MeanGrey(Bitmap bitmap)
        {
            long sum = 0;
            for (int y = 0; y < bitmap.Height; y++)
            {
                for (int x = 0; x < bitmap.Width; x++)
                {
                    Color pixel = bitmap.GetPixel(x, y);
                    sum += (pixel.R + pixel.G + pixel.B) / 3;
                }
            }
            return (int)(sum / ((long)bitmap.Width * bitmap.Height));
        }
    }
}
