/*
 * Contract for creating a product from its product information.
 */
namespace DortaTor.Hardware.Products
{
	public interface IProductFactory
	{
		Product CreateProduct(ProductInfo productInfo);
	}
}
