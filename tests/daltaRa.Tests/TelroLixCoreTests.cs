using System;
using System.IO;
using daltaRa.Common;
using daltaRa.Database;
using Xunit;

namespace daltaRa.Tests
{
    [Collection("ProgramDataFolder")]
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

        // Each save is logged as a row of the database changes file, below its header.
        [Fact]
        public void ASavedRowIsLoggedInTheDatabaseChangesFile()
        {
            daltaRaSpecialFolders.RootFolderOverride = Path.Combine(Path.GetTempPath(), "daltaRa.Tests." + Guid.NewGuid().ToString("N"));
            try
            {
                daltaRaSpecialFolders.CheckFolderExists(daltaRaSpecialFolders.DatabaseFolder);
                var db = new daltaRaDatabase();
                using (var builder = new DbBuilder(db.GetConnection()))
                    builder.CreateTheDatabase();
                using (var uofw = new DbUnitOfWork(db))
                {
                    uofw.UserRepository.Add(new DbUser { Username = "anna", FullName = "Anna Berg" });
                    Assert.True(uofw.UserRepository.SaveChanges());
                }

                string[] log = File.ReadAllLines(Path.Combine(daltaRaSpecialFolders.RootFolderOverride, "DatabaseChanges", "daltaRaDatabaseLogs.csv"));
                Assert.Equal("Timestamp,TableName,ChangeType,Changes", log[0]);
                Assert.Contains(log, line => line.Contains(",Inserts,") && line.Contains("'Username':'anna'"));
            }
            finally
            {
                Directory.Delete(daltaRaSpecialFolders.RootFolderOverride, true);
            }
        }
    }
}
