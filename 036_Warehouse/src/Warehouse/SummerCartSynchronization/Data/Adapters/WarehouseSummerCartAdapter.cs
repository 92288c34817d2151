/*
 * Adjusts catalog modify requests sent to the SummerCart SOAP service and cleans up after their
 * responses. Before sending, it removes images from manufacturers and categories. Product and
 * variant images that have a URI but no loaded bytes are loaded through the WarehouseDataAdapter
 * and sent base64-encoded in place of the URI. After the response, those bytes are dropped from
 * the catalog items again.
 */
using System;
using SummerCart.SynchronizationService.Adapters;
using SummerCart.SynchronizationService;
using SummerCart.SynchronizationService.SummerCartService;
using Warehouse.SummerCartSynchronization.Data;
using SummerCart.SynchronizationService.Entities;

namespace Warehouse.SummerCartSynchronization.Data.Adapters
{
    public class WarehouseSummerCartAdapter: SummerCartAdapterBase
    {
        public WarehouseSummerCartAdapter()
            : base()
        {
            
        }

        /// <summary>
        /// Casts the base DataAdapter; if it holds another adapter type, the cast throws
        /// InvalidCastException.
        /// </summary>
        public WarehouseDataAdapter WarehouseDataAdapter
        {
            get
            {
                return (WarehouseDataAdapter)DataAdapter;
            }
        }

        protected override void OnBeforeModify(Catalog catalog, scSoapApiModifyRequest request)
        {
            if (request == null) return;

            // The else-if chain adjusts only the first non-null collection, in the order
            // manufacturers, categories, product images, variants; a request carrying several
            // kinds has only that first one changed.
            if (request.ManufacturerOperation != null)
            {
                foreach (scSoapApiManufacturerOperation op in request.ManufacturerOperation)
                {
                    // Only added or updated entries lose their image; other operation types pass
                    // through as built.
                    if (op.Operation == scSoapApiOperationType.Add || op.Operation == scSoapApiOperationType.Update)
                    {
                        op.Manufacturer.ManufacturerImage = null;
                    }
                }
            }
            else if (request.CategoryOperation != null)
            {
                foreach (scSoapApiCategoryOperation op in request.CategoryOperation)
                {
                    if (op.Operation == scSoapApiOperationType.Add || op.Operation == scSoapApiOperationType.Update)
                    {
                        op.Category.CategoryImage = null;
                    }
                }
            }
            else if (request.ProductImageOperation != null)
            {
                foreach (scSoapApiProductImageOperation op in request.ProductImageOperation)
                {
                    if (op.Operation == scSoapApiOperationType.Add || op.Operation == scSoapApiOperationType.Update)
                    {
                        // The sync ID links the outgoing entry to the catalog's ProductImage,
                        // whose loaded bytes decide what is sent.
                        string pimageId = op.ProductImage.ProductImageSyncInfo.ProductImageSyncId;
                        ProductImage ci = catalog.ProductImages.FindById(pimageId);
                        if(ci != null && ci.OriginalImage != null)
                        {
                            // Loading is attempted only for a URI with no bytes yet, so an image
                            // that already holds data leaves the request as built.
                            if (!string.IsNullOrEmpty(ci.OriginalImage.ImageUri) && ci.OriginalImage.ImageData == null)
                            {
                                WarehouseDataAdapter.UpdateProductImageData(ci);
                                // If loading produced no bytes, the entry keeps its URI; otherwise
                                // the URI is cleared and the bytes go inline, e.g. bytes 1, 2, 3
                                // become "AQID".
                                if (ci.OriginalImage.ImageData != null)
                                {
                                    op.ProductImage.ProductImageOriginal.ImageUri = null;
                                    op.ProductImage.ProductImageOriginal.ImageEncoded = Convert.ToBase64String(ci.OriginalImage.ImageData);
                                }
                            }
                        }
                    }
                }
            }
            else if (request.ProductVariantOperation != null)
            {
                foreach (scSoapApiProductVariantOperation op in request.ProductVariantOperation)
                {
                    if (op.Operation == scSoapApiOperationType.Add || op.Operation == scSoapApiOperationType.Update)
                    {
                        string pvarId = op.ProductVariant.ProductVariantSyncInfo.ProductVariantSyncId;
                        ProductVariant pvar = catalog.ProductVariants.FindById(pvarId);
                        if (pvar != null)
                        {
                            if (!string.IsNullOrEmpty(pvar.OriginalImage.ImageUri) && pvar.OriginalImage.ImageData == null)
                            {
                                WarehouseDataAdapter.UpdateProductVariantImageData(pvar);
                                if (pvar.OriginalImage.ImageData != null)
                                {
                                    op.ProductVariant.ProductVariantImageOriginal.ImageUri = null;
                                    op.ProductVariant.ProductVariantImageOriginal.ImageEncoded = Convert.ToBase64String(pvar.OriginalImage.ImageData);
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// The response decides which branch runs, but the loops walk the matching collection on
        /// the request.
        /// </summary>
        protected override void OnAfterModify(Catalog catalog, scSoapApiModifyRequest request, scSoapApiModifyResponse response)
        {
            if (response == null) return;

            // Manufacturer and category results need no cleanup, since OnBeforeModify loaded no
            // bytes for them.
            if (response.ManufacturerOperationResult != null)
            {
                return;
            }
            else
            {
                if (response.CategoryOperationResult != null)
                {
                    return;
                }
                else
                {
                    if (response.ProductImageOperationResult != null)
                    {
                        foreach (scSoapApiProductImageOperation op in request.ProductImageOperation)
                        {
                            if (op.Operation == scSoapApiOperationType.Add || op.Operation == scSoapApiOperationType.Update)
                            {
                                string pimageId = op.ProductImage.ProductImageSyncInfo.ProductImageSyncId;
                                ProductImage pimage = catalog.ProductImages.FindById(pimageId);
                                // Clearing ImageData means a later OnBeforeModify for the same
                                // image again finds a URI with no bytes and reloads it, so loaded
                                // data is not kept between requests.
                                if (pimage != null)
                                    pimage.OriginalImage.ImageData = null;
                            }
                        }
                    }
                    else if (response.ProductVariantOperationResult != null)
                    {
                        foreach (scSoapApiProductVariantOperation op in request.ProductVariantOperation)
                        {
                            if (op.Operation == scSoapApiOperationType.Add || op.Operation == scSoapApiOperationType.Update)
                            {
                                string pvarId = op.ProductVariant.ProductVariantSyncInfo.ProductVariantSyncId;
                                ProductVariant pvar = catalog.ProductVariants.FindById(pvarId);
                                if (pvar != null && pvar.OriginalImage != null)
                                    pvar.OriginalImage.ImageData = null;
                            }
                        }
                    }
                }
            }
        }
    }
}
