/*
 * Checks picture items in an open wallet on a simulated phone. Each test builds its wallet with
 * Phones.WithOpenWallet, adds a picture through AddPicture and matches quoted fragments of the
 * returned screen text, such as row "Red" "64x48". That size is the width and height Phones.Image
 * wrote. The export and hub tests pass their own temp folder as the pictures directory, so the
 * files placed there can be listed and compared. Every test ends by calling Quit on the phone.
 */
using System.IO;
using PhoneStandIn;
using SkiaSharp;
using Xunit;

namespace PandorasWallet.Tests
{
    public class PictureTests
    {
        /// <summary>+, "picture": the chooser opens at once; pick the file, name it, save.</summary>
        static string AddPicture(Phone phone, string name, string file)
        {
            phone.AppBar(0);
            phone.Tap("PickerBoxList[12]");
            // The chooser must already be open before the photo is handed over; if the page did
            // not open it at once, Photo would have nothing to answer.
            Assert.True(phone.PhotoChooserOpen);
            // Right after a photo is chosen, save is still disabled because no name has been typed
            // yet.
            Assert.Contains("appbar 0 \"save\" disabled", phone.Photo(file));
            phone.Type("PictureNameTextBox", name);
            // Returns the screen after saving, which callers search for the new row.
            return phone.AppBar(0);
        }

        [Fact]
        public void AddedPictureIsListedWithItsSize()
        {
            var phone = Phones.WithOpenWallet();
            var screen = AddPicture(phone, "Red", Phones.Image(64, 48));
            Assert.Equal("PandorasWallet.MainPage", phone.PageOf());
            Assert.Contains("row \"Red\" \"64x48\"", screen);
            phone.Quit();
        }

        [Fact]
        public void ViewedPictureIsExportedToThePictureLibrary()
        {
            var library = Directory.CreateTempSubdirectory("pw-").FullName;
            var file = Phones.Image(40, 30, SKEncodedImageFormat.Jpeg);
            var phone = Phones.WithOpenWallet(pictures: library);
            AddPicture(phone, "Shot", file);

            // The row at index 2 is the picture just added, as the "Shot" title check below
            // proves.
            var screen = phone.Tap("StoreList[2]");
            Assert.Equal("PandorasWallet.ViewItemPage", phone.PageOf());
            Assert.Contains("PageTitle text \"Shot\"", screen);
            Assert.Contains("image 40x30", screen);
            Assert.Contains("appmenu 0 \"export\"", screen);
            phone.AppMenu(0);

            // Exactly one file must appear. Its name starts with the picture name and an
            // underscore, and its bytes equal the JPEG source, so the export writes the stored
            // image unchanged.
            var saved = Assert.Single(Directory.GetFiles(library));
            Assert.StartsWith("Shot_", Path.GetFileName(saved));
            Assert.Equal(File.ReadAllBytes(file), File.ReadAllBytes(saved));
            phone.Quit();
        }

        [Fact]
        public void EditedPictureTakesItsNewNameAndPhoto()
        {
            var phone = Phones.WithOpenWallet();
            AddPicture(phone, "Red", Phones.Image(64, 48));

            // The row's context menu "edit" opens the edit page with the current name already in
            // the box.
            var screen = phone.Menu("StoreList[2]", "edit");
            Assert.Contains("PageTitle text \"edit picture\"", screen);
            Assert.Contains("PictureNameTextBox textbox \"Red\"", screen);
            // Tapping the image reopens the chooser, and the 30x20 photo replaces the 64x48 one.
            phone.Tap("CurrentImage");
            phone.Photo(Phones.Image(30, 20));
            phone.Type("PictureNameTextBox", "Blue");
            screen = phone.AppBar(0);
            Assert.Contains("row \"Blue\" \"30x20\"", screen);
            // The old name is gone, so the edit replaced the item rather than adding a second one.
            Assert.DoesNotContain("\"Red\"", screen);

            // From the view page, a rename alone: the page finds the picture again by its old path.
            phone.Tap("StoreList[2]");
            // On the view page, AppBar 0 opens the same edit page.
            phone.AppBar(0);
            phone.Type("PictureNameTextBox", "Green");
            screen = phone.AppBar(0);
            // Saving returns to the view page, not the list, with the new title and the photo
            // kept. Back then shows the renamed row.
            Assert.Equal("PandorasWallet.ViewItemPage", phone.PageOf());
            Assert.Contains("PageTitle text \"Green\"", screen);
            Assert.Contains("image 30x20", screen);
            Assert.Contains("row \"Green\" \"30x20\"", phone.Back());
            phone.Quit();
        }

        [Fact]
        public void PhotoFromTheHubIsSavedInTheTopFolder()
        {
            var library = Directory.CreateTempSubdirectory("pw-").FullName;
            Phones.Image(50, 40, dir: library, name: "hub.png");
            // The token is the file name inside the library folder. With it, the wallet opens
            // straight onto the new picture page showing that image.
            var phone = Phones.WithOpenWallet(token: "hub.png", pictures: library);

            var screen = phone.Screen();
            Assert.Equal("PandorasWallet.NewPicturePage", phone.PageOf());
            Assert.Contains("CurrentImage image 50x40", screen);
            phone.Type("PictureNameTextBox", "Hub");
            screen = phone.AppBar(0);
            Assert.Equal("PandorasWallet.MainPage", phone.PageOf());
            // FolderMap showing only "Root" at index 0 means the hub picture was saved in the top
            // folder.
            Assert.Contains("FolderMap[0] text \"Root\"", screen);
            Assert.Contains("row \"Hub\" \"50x40\"", screen);
            phone.Quit();
        }

        [Fact]
        public void CancelledChooserLeavesNothingToSave()
        {
            var phone = Phones.WithOpenWallet();
            phone.AppBar(0);
            phone.Tap("PickerBoxList[12]");
            // A cancelled chooser leaves the page open with no image.
            phone.PhotoCancel();
            var screen = phone.Type("PictureNameTextBox", "Nothing");
            Assert.Contains("CurrentImage image (none)", screen);
            // A name alone is not enough: save stays disabled while no photo is present.
            Assert.Contains("appbar 0 \"save\" disabled", screen);

            phone.Tap("CurrentImage");
            Assert.True(phone.PhotoChooserOpen);
            // The newline right after "save" means the text " disabled" does not follow, so a
            // photo plus a name enables save.
            Assert.Contains("appbar 0 \"save\"\n", phone.Photo(Phones.Image(10, 10)));
            phone.Quit();
        }

        [Fact]
        public void TakenPictureNameAsksToOverwrite()
        {
            var phone = Phones.WithOpenWallet();
            // Room under the trial's 3 items: the default "my bank" goes first.
            phone.Tap("StoreList[0]");
            phone.Menu("StoreList[0]", "delete");
            phone.Ok();
            phone.Back();
            AddPicture(phone, "Red", Phones.Image(64, 48));

            // "red" differs from "Red" only in case and still counts as taken.
            AddPicture(phone, "red", Phones.Image(30, 20));
            Assert.Equal("overwrite?", phone.MessageBoxText.Split('\n')[0]);
            phone.Cancel();
            // Cancel keeps the user on the new picture page with the entries intact, so AppBar 0
            // can save again.
            Assert.Equal("PandorasWallet.NewPicturePage", phone.PageOf());

            phone.AppBar(0);
            var screen = phone.Ok();
            Assert.Equal("PandorasWallet.MainPage", phone.PageOf());
            // Confirming replaces the old item: only the lowercase name with the new 30x20 size
            // remains.
            Assert.Contains("row \"red\" \"30x20\"", screen);
            Assert.DoesNotContain("\"Red\"", screen);
            phone.Quit();
        }
    }
}
