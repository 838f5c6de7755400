using System;
using System.Diagnostics;
using Xunit;
using Zenvitor.CommUtilities.Base.V2.Models;
using Zenvitor.CommUtilities.Base.V2.Product;
using Zenvitor.CommUtilities.Base.V2.Unlimited;

namespace Zenvitor.CommUtilities.Base.V2.Tests
{
    public class BaseV2Tests
    {
        private static readonly EnumProductID Recorder = (EnumProductID)166;

        [Fact]
        public void CatalogueComesFromTheEmbeddedJson()
        {
            Assert.Equal(new[] { Recorder }, CommProduct.GetAllProductIDs());
            Assert.Equal("zenvitor-screen-recorder-pro", CommProduct.GetProductIdentify(Recorder));
            Assert.Equal(Recorder, CommProduct.GetProductID("zenvitor-screen-recorder-pro"));

            var info = CommProduct.GetProductInfo(Recorder, "English", "unlimited");
            Assert.Equal("Zenvitor Screen Recorder Pro", info.Name);
            Assert.Equal("166", info.ID);
            Assert.Equal("https://store.zenvitor.example/store/screen-recorder-pro.html", info.StoreUrl);
            Assert.Equal("https://www.zenvitor.example/support", info.FAQUrl);
            Assert.StartsWith("Copyright © " + DateTime.Now.Year + " Zenvitor", CommProduct.GetCopyright("English"));
        }

        /// <summary>A language the data lacks gets the English entry; an unknown product gets nothing.</summary>
        [Fact]
        public void CatalogueFallsBackToEnglish()
        {
            Assert.Equal("Zenvitor Screen Recorder Pro", CommProduct.GetProductInfo(Recorder, "French", "saas").Name);
            Assert.Null(CommProduct.GetProductInfo((EnumProductID)7, "English", "saas"));
        }

        [Fact]
        public void UnlimitedCheckRefusesPlainStartAndForeignParent()
        {
            UnlimitedClient.AuthorizeCheck(false, new[] { "recorder.exe" });
            Assert.False(UnlimitedClient.LaunchedByUnlimited);
            Assert.False(UnlimitedClient.Authorized);

            // Arguments naming a parent that is not the Unlimited launcher authorise nothing.
            UnlimitedClient.AuthorizeCheck(false, new[] { "UmlimitedArgs=parent=" + Process.GetCurrentProcess().Id + "&email=a@b.example&port=1" });
            Assert.True(UnlimitedClient.LaunchedByUnlimited);
            Assert.False(UnlimitedClient.Authorized);
            Assert.Null(UnlimitedClient.AuthorizedUserEmail);
        }
    }
}
