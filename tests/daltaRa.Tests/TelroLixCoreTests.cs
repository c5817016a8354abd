using daltaRa.Database;
using Xunit;

namespace daltaRa.Tests
{
    public class TelroLixCoreTests
    {
        // Log-in checks a typed password against the stored hash (DbUser.IsPasswordMatch), and a
        // password change compares the new hash with the user's recent ones, so a hash must be
        // the same for the same password and user, and differ for another password or user.
        [Fact]
        public void DbUserPasswordIsStoredAsAHashSaltedWithTheUserName()
        {
            var user = new DbUser { Username = "operator1" };
            user.NewPassword = "Secret#1";
            string stored = user.Password;

            Assert.NotEqual("Secret#1", stored);
            Assert.True(user.IsPasswordMatch("Secret#1"));
            Assert.False(user.IsPasswordMatch("secret#1"));
            Assert.Equal(stored, DbUser.GeneratePasswordHash("Secret#1", "operator1"));
            Assert.NotEqual(stored, DbUser.GeneratePasswordHash("Secret#1", "operator2"));
        }
    }
}
