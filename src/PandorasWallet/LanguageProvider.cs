/*
 * Hands out one static AppResources instance, so every LanguageProvider returns the same object.
 */
using PandorasWallet.Resources;

namespace PandorasWallet
{
    public class LanguageProvider
    {
        private static readonly AppResources _core = new AppResources();

        public AppResources Core
        {
            get { return _core; }
        }
    }
}
