// Does the ERP host's part for CLFVEBOLL: makes the entity for a company, adds a body row and
// changes its packages and measures as a user would, printing ec_quant after each change and any
// message the entity raises.
// Usage: BFVEBOLLExample "<connection string>" <company> <article> <unit> <packages> <measure1> <measure2>
using System;
using System.Data;
using System.Globalization;
using SytaVan;

static class Program
{
    static int Main(string[] args)
    {
        if (args.Length < 7)
        {
            Console.Error.WriteLine("usage: BFVEBOLLExample \"<connection string>\" <company> <article> <unit> <packages> <measure1> <measure2>");
            return 2;
        }
        var app = new CLE__APP { ConnAzi = args[0], Ditta = args[1] };
        var entity = new CLFVEBOLL();
        entity.Init(app);
        entity.RemoteEvent += (object sender, ref NTSEventArgs e) => Console.WriteLine("message: " + e.strMessage);
        DataTable corpo = entity.dsShared.Tables["CORPO"];
        DataRow row = corpo.NewRow();
        row["ec_codart"] = args[2];
        row["ec_unmis"] = args[3];
        corpo.Rows.Add(row);
        string[] columns = { "ec_misura1", "ec_misura2", "ec_colli" };
        for (int i = 0; i < columns.Length; i++)
        {
            row[columns[i]] = decimal.Parse(args[i == 2 ? 4 : 5 + i], CultureInfo.InvariantCulture);
            Console.WriteLine($"{columns[i]} = {row[columns[i]]}: ec_quant = {row["ec_quant"]}");
        }
        return 0;
    }
}
