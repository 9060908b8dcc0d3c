/*
 * Builds a themed path for an icon file by putting the contrast colour folder between its
 * directory and its name: "icons/key.png" becomes "icons/<contrast>/key.png".
 */
using System.IO;

namespace PandorasWallet
{
    public class DynamicIcon
    {
        public DynamicIcon(string file)
        {
            BaseFile = file;

            File = Path.GetDirectoryName(file)
                + "/" + App.GetContrastColorName()
                + "/" + Path.GetFileName(file);
        }

        public string BaseFile { get; private set; }

        public string File { get; private set; }

        public string Name
        {
            // Name comes from BaseFile, so it has no colour folder and no extension: "key".
            get { return Path.GetFileNameWithoutExtension(BaseFile); }
        }
    }
}
