// Stand-in for Plugin.InAppBilling (Google Play / App Store billing), which cannot run off a phone.
// The store answers unpaid: connecting succeeds, nothing is owned and a purchase returns nothing.
// Only a test's own call to AddProduct makes a product owned or purchasable (a test may start from a new store).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace Plugin.InAppBilling
{
    public enum ItemType { InAppPurchase, Subscription }

    public enum PurchaseError { RestoreFailed }

    public class InAppBillingPurchase
    {
        public string ProductId { get; set; }
    }

    public class InAppBillingPurchaseException : Exception
    {
        public PurchaseError PurchaseError { get; }

        public InAppBillingPurchaseException(PurchaseError error) : base(error.ToString()) => PurchaseError = error;
    }

    public interface IInAppBilling
    {
        Task<bool> ConnectAsync(bool enablePendingPurchases);
        Task<IEnumerable<InAppBillingPurchase>> GetPurchasesAsync(ItemType itemType);
        Task<InAppBillingPurchase> PurchaseAsync(string productId, ItemType itemType, string payload);
        Task DisconnectAsync();
    }

    public class InAppBillingImplementation : IInAppBilling
    {
        private readonly Dictionary<string, (ItemType Type, bool Owned)> mProducts = new Dictionary<string, (ItemType, bool)>();

        /// <summary>For tests only: a product the store sells, owned already or not.</summary>
        public void AddProduct(string productId, ItemType itemType, bool owned) => mProducts[productId] = (itemType, owned);

        public Task<bool> ConnectAsync(bool enablePendingPurchases) => Task.FromResult(true);

        public Task<IEnumerable<InAppBillingPurchase>> GetPurchasesAsync(ItemType itemType) =>
            Task.FromResult<IEnumerable<InAppBillingPurchase>>(mProducts
                .Where(p => p.Value.Owned && p.Value.Type == itemType)
                .Select(p => new InAppBillingPurchase { ProductId = p.Key }).ToList());

        public Task<InAppBillingPurchase> PurchaseAsync(string productId, ItemType itemType, string payload)
        {
            if (!mProducts.TryGetValue(productId, out var product) || product.Type != itemType)
                return Task.FromResult<InAppBillingPurchase>(null);
            mProducts[productId] = (itemType, true);
            return Task.FromResult(new InAppBillingPurchase { ProductId = productId });
        }

        public Task DisconnectAsync() => Task.CompletedTask;
    }

    public static class CrossInAppBilling
    {
        public static bool IsSupported => true;

        public static IInAppBilling Current { get; set; } = new InAppBillingImplementation();
    }
}
