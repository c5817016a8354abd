/*
 * Carries one accessory row and its matching accessory class row from the join in
 * DbAccessoryObjectManager.
 */
namespace daltaRa.Database
{
    public class Result
    {
        public DbAccessory AccessoryTable { get; set; }
        public DbAccessoryClass AccessoryClassTable { get; set; }
    }
}
