/*
 * Builds the profile of the logged-in user from the rights set at login, plus a Config query for
 * the e-mail and photo. That query runs synchronously in the constructor on the login connection,
 * so login must come first and any database error escapes the constructor.
 */
using DORVOLIO.Models;
using System;
using System.Collections.Generic;
using System.Data.SqlClient;

namespace DORVOLIO.ViewModels
{
    public class UserProfileViewModel
    {
        /// <summary>The logged-in user: name, e-mail, rights and photo from that user's Config row.</summary>
        public User User { get; }

        public UserProfileViewModel()
        {
            var 权限 = new List<string>();
            // With both rights the list holds four entries; with neither it is empty.
            if (Authoritys.Sale_Product_Customer) 权限.AddRange(new[] { "销售", "商品", "客户" });
            if (Authoritys.ReportHide) 权限.Add("报表");
            User = new User
            {
                Username = Authoritys.EmployeName,
                FavoriteTech = 权限,
                TopFollowers = new List<string>(),
                Achievements = new List<string>()
            };
            using (var con = new SqlConnection(MsSQL.ConnectionString))
            using (var cmd = new SqlCommand("select isnull(Email, ''), Photo from Config where EmployeeID = @EmployeeID", con))
            {
                cmd.Parameters.AddWithValue("@EmployeeID", Authoritys.EmployeeID);
                con.Open();
                // With no Config row for the EmployeeID, Email and Image keep User's defaults.
                using (var reader = cmd.ExecuteReader())
                    if (reader.Read())
                    {
                        User.Email = reader.GetString(0);
                        // A NULL Photo gives a null Image rather than an empty stream.
                        User.Image = 转换.BytesToStream(reader.IsDBNull(1) ? null : (byte[])reader[1]);
                    }
            }
        }
    }
}
