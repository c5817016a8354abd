using System;
using TelroLix.Core;
using System.Data.Linq;

namespace daltaRa.Database
{
	/// <summary>
	/// This repository contains methods related to the User object.
	/// </summary>
	public class DbUserRepository : RepositoryBase<DbUser>
	{
		/// <summary>
		/// Create a new DbUserRepository class using the provided <see cref="DataContext"/>
		/// </summary>
		/// <param name="dataContext">The data context for this repository.</param>
		public DbUserRepository(DataContext dataContext)
			: base(dataContext, "")
		{
		}

		/// <overloads>
		/// Indicates whether a specific user is in the user collection.
		/// </overloads>
		/// <summary>
		/// Indicates whether a specific user is in the user collection.
		/// </summary>
		/// <param name="userName">User Name to find in the user collection.</param>
		/// <returns>True if user is found in the UserCollection.</returns>
		public override bool Contains(string userName)
		{
			try
			{
				// When the counting query throws, the catch below repeats the same test by loading
				// every user through GetAll and comparing names in memory, so the answer stays the
				// same but costs a full read.
				return Count(c => c.Username == userName) > 0;
			}
			catch
			{
				// This loop only runs after the query above has failed, and any exception thrown
				// while enumerating GetAll is not caught here.
				foreach (DbUser item in GetAll())
				{
					if (item.Username == userName)
					{
						return true;
					}
				}
				return false;
			}
		}

		/// <summary>
		/// Indicates whether a specific user is in the user collection.
		/// </summary>
		/// <param name="userFullName">User Full Name to find in the user collection.</param>
		/// <returns>True if user is found in the UserCollection.</returns>
		public Boolean ContainsUserFullName(string userFullName)
		{
			try
			{
				return Count(c => c.FullName == userFullName) > 0;
			}
			catch
			{
				foreach (DbUser item in GetAll())
				{
					if (item.FullName == userFullName)
					{
						return true;
					}
				}
				return false;
			}
		}

		/// <summary>
		/// Indicates whether a specific user is in the user collection.
		/// </summary>
		/// <param name="userName">User Name to find in the user collection.</param>
		/// <returns>True if user is found in the UserCollection.</returns>
		public Boolean ContainsUserName(string userName)
		{
			try
			{
				return Count(c => c.Username == userName) > 0;
			}
			catch
			{
				foreach (DbUser item in GetAll())
				{
					if (item.Username == userName)
					{
						return true;
					}
				}
				return false;
			}
		}

		/// <overloads>
		/// Gets a specific user from the repository.
		/// </overloads>
		/// <summary>
		/// Gets a specific user from the repository.
		/// </summary>
		/// <param name="userFullName">
		/// <para>The user full name to retrieve from the collection by user full name.</para>
		/// </param>
		/// <returns>
		/// <para>The <see cref="DbUser"/> from the user collection.</para>
		/// <para>Returns null if match is not found.</para>
		/// </returns>
		public DbUser GetSingleByUserFullName(string userFullName)
		{
			try
			{
				// A count of zero returns null before GetSingle is called, so the lookup at the
				// end only runs once a match is known to exist.
				if (Count(c => c.FullName == userFullName) == 0)
				{
					return null;
				}
			}
			catch
			{
				// The in-memory scan only decides whether a match exists; the user is still
				// fetched through GetSingle, which issues a new query.
				foreach (DbUser item in GetAll())
				{
					if (item.FullName == userFullName)
					{
						return GetSingle(c => c.FullName == userFullName);
					}
				}
				return null;
			}

			return GetSingle(c => c.FullName == userFullName);
		}

		/// <summary>
		/// Gets a specific user from the repository.  In addition specifies if an exception is thrown if the item is not found.
		/// </summary>
		/// <param name="userFullName">The key to retrieve from the collection by user full name.</param>
		/// <param name="throwException">Indicates whether an exception is thrown if the item is not found.</param>
		/// <returns>The <see cref="DbUser"/> from the user collection.</returns>
		public DbUser GetSingleByUserFullName(String userFullName, Boolean throwException)
		{
			// Existence is tested first so that a missing full name gives either null or a
			// DbException naming the value, rather than whatever GetSingle does on no match.
			if (ContainsUserFullName(userFullName))
			{
				return GetSingle(c => c.FullName == userFullName);
			}
			if (throwException)
			{
				throw new DbException(String.Format("User Full Name '{0}' not found", userFullName));
			}

			return null;
		}

		/// <summary>
		/// Gets a specific user from the repository.  In addition specifies if an exception is thrown if the item is not found.
		/// </summary>
		/// <param name="userName">The key to retrieve from the collection by User Name.</param>
		/// <param name="throwException">Indicates whether an exception is thrown if the item is not found.</param>
		/// <returns>The <see cref="DbUser"/> from the user collection.</returns>
		public DbUser GetSingleByUserName(String userName, Boolean throwException = false)
		{
			if (ContainsUserName(userName))
			{
				return GetSingle(c => c.Username == userName);
			}
			if (throwException)
			{
				throw new DbException(String.Format("UserName '{0}' not found", userName));
			}

			return null;
		}

		/// <summary>
		/// Gets a specific user from the repository.
		/// </summary>
		/// <param name="userName">The userName to retrieve from the collection by userName.</param>
		/// <returns>The <see cref="DbUser"/> from the user collection.</returns>
		public override DbUser GetSingle(string userName)
		{
			return GetSingle(userName, false);
		}

		/// <summary>
		/// Gets a specific user from the repository.  In addition specifies if an exception is thrown if the item is not found.
		/// </summary>
		/// <param name="userName">The key to retrieve from the collection by User Name.</param>
		/// <param name="throwException">Indicates whether an exception is thrown if the item is not found.</param>
		/// <returns>The <see cref="DbUser"/> from the user collection.</returns>
		public override DbUser GetSingle(String userName, Boolean throwException)
		{
			// This overload backs the key check in CreateUniqueKey through Contains, so a user key
			// and a Username are compared as the same value.
			if (Contains(userName))
			{
				return GetSingle(c => c.Username == userName);
			}
			if (throwException)
			{
				throw new DbException(string.Format("UserName '{0}' not found", userName));
			}

			return null;
		}

		/// <summary>
		/// Creates a unique key using the default prefix.
		/// </summary>
		/// <returns>A unique key.</returns>
		public override string CreateUniqueKey()
		{
			// The default prefix passes through the same scan, so keys such as "UA0001" are
			// checked against the Username column like any other.
			return CreateUniqueKey("UA");
		}

		/// <summary>
		/// Creates a unique key using the provided prefix.
		/// </summary>
		/// <param name="prefix">Prefix that will be added to the key.</param>
		/// <returns>A unique key combination of the prefix and a number.</returns>
		public override string CreateUniqueKey(string prefix)
		{
			string uniqueKey = String.Empty;
			// Numbering starts one past the current row count, so with 7 users and prefix "UA" the
			// first candidate is "UA0008"; each taken key moves on to the next number until
			// Contains finds no user with that name.
			int x = Count() + 1;

			do
			{
				// The format pads to at least four digits, so 12 becomes "0012", while 12345 keeps
				// all five digits and the key simply grows longer.
				uniqueKey = String.Format("{0}{1:0000}", prefix, x);
				
				x++;
			} while (Contains(uniqueKey));

			return uniqueKey;
		}
	}
}
