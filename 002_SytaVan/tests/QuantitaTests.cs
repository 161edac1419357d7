using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using SytaVan;
using Xunit;

/// <summary>
/// CLFVEBOLL as the host joins it: a body row of CORPO whose packages and measures change, on a
/// company in the SQL Server stand-in (SQLSERVER_STANDIN).
/// </summary>
public class QuantitaTests
{
    /// <summary>
    /// A new name each run gives each run an empty database of its own.
    /// </summary>
    static readonly string Db = "AZV_" + Guid.NewGuid().ToString("N").Substring(0, 8);
    static bool _creato;

    readonly CLFVEBOLL _entity = new CLFVEBOLL();
    readonly List<string> _messaggi = new List<string>();

    public QuantitaTests()
    {
        var app = new CLE__APP { Ditta = "AZI", ConnAzi = $"Server={Environment.GetEnvironmentVariable("SQLSERVER_STANDIN")};Database={Db};UID=sa;pwd=segreta" };
        // xUnit builds a new instance for each test, so the flag is static and the script runs
        // only once per process.
        if (!_creato)
        {
            using (var conn = new SqlConnection(app.ConnAzi))
            using (var cmd = new SqlCommand(File.ReadAllText(Path.Combine(Path.GetDirectoryName(typeof(QuantitaTests).Assembly.Location), "azienda.sql")) +
                "INSERT INTO artico (codditt, ar_codart, ar_codtagl) VALUES ('AZI','V1',0),('AZI','D',0),('AZI','M',0),('AZI','L',0),('AZI','X1',0),('AZI','X2',0),('AZI','X3',0),('AZI','T1',5);", conn))
            {
                conn.Open();
                cmd.ExecuteNonQuery();
            }
            _creato = true;
        }
        _entity.Init(app);
        _entity.RemoteEvent += (object sender, ref NTSEventArgs e) => _messaggi.Add(e.strMessage);
    }

    DataRow Riga(string codart, string unmis, decimal misura1, decimal misura2, decimal quant = 0)
    {
        // A row loaded whole raises no column change, as when the host reads a document.
        return _entity.dsShared.Tables["CORPO"].Rows.Add(codart, unmis, 0m, misura1, misura2, 0m, quant);
    }

    /// <summary>
    /// Article D yields the package count whatever the measures. In the last case 0.56 equals 2 ×
    /// 0.28, with 25.3 rounded up to 28 as ArrotondamentoVetrai does.
    /// </summary>
    [Theory]
    [InlineData("D", "MQ", 25.3, 10, 3, 3)]
    [InlineData("V1", "MQ", 10, 10, 2, 0.12)]      // 24 x 24 = 0.0576 -> 0.06 a piece
    [InlineData("L", "MQ", 24.2, 10.5, 2, 0.06)]   // 25 x 11 = 0.0275 -> 0.03 a piece
    [InlineData("X1", "MQ", 10, 10, 1, 0.06)]      // 24 x 24 = 0.0576 < 0.06: 10 x 60
    [InlineData("X2", "MQ", 48, 48, 2, 0.6)]       // 0.2304 < 0.3: 100 x 30
    [InlineData("X3", "MQ", 48, 100, 1, 0.5)]      // 0.48 < 0.5: 100 x 50
    [InlineData("X3", "MQ", 60, 100, 1, 0.6)]
    [InlineData("V1", "ML", 25.3, 10, 2, 0.56)]
    public void Colli_RicalcolaLaQuantita(string codart, string unmis, double misura1, double misura2, double colli, double attesa)
    {
        var row = Riga(codart, unmis, (decimal)misura1, (decimal)misura2);
        row["ec_colli"] = (decimal)colli;
        // InlineData cannot hold decimals, so doubles are cast. The cast keeps 0.12 as 0.12m, and
        // decimal equality ignores trailing zeros.
        Assert.Equal((decimal)attesa, (decimal)row["ec_quant"]);
        Assert.Empty(_messaggi);
    }

    [Fact]
    public void Colli_RegoleCheLascianoLaRiga()
    {
        var row = Riga("V1", "MQ", 10, 10);
        // While bInValidazQuant is set, the change of packages computes nothing. Each flag is put
        // back before the next block so it does not touch the later rows.
        _entity.bInValidazQuant = true;
        row["ec_colli"] = 2m;
        Assert.Equal(0m, row["ec_quant"]);
        _entity.bInValidazQuant = false;

        // With lNoModifQuantSuColli at 1, a quantity already on the row (5) is kept, but an empty
        // one is still filled.
        _entity.lNoModifQuantSuColli = 1;
        var inserita = Riga("V1", "MQ", 10, 10, 5);
        inserita["ec_colli"] = 2m;
        Assert.Equal(5m, inserita["ec_quant"]);
        var vuota = Riga("V1", "MQ", 10, 10);
        vuota["ec_colli"] = 2m;
        Assert.Equal(0.12m, vuota["ec_quant"]);
        _entity.lNoModifQuantSuColli = 0;

        // bModTCO leaves T1, the only article with a non-zero ar_codtagl, at 0 while V1 is still
        // computed.
        _entity.bModTCO = true;
        var taglio = Riga("T1", "MQ", 10, 10);
        taglio["ec_colli"] = 2m;
        Assert.Equal(0m, taglio["ec_quant"]);
        var normale = Riga("V1", "MQ", 10, 10);
        normale["ec_colli"] = 2m;
        Assert.Equal(0.12m, normale["ec_quant"]);
    }

    [Fact]
    public void Misure_RicalcolanoTranneDeM()
    {
        var row = Riga("V1", "MQ", 10, 10);
        row["ec_colli"] = 2m;
        // Trace: 100 × 24 gives 0.24 a piece, times 2 packages = 0.48. Then 50 rounds up to 52,
        // 100 × 52 gives 0.52, times 2 = 1.04.
        row["ec_misura1"] = 100m;
        Assert.Equal(0.48m, row["ec_quant"]);
        row["ec_misura2"] = 50m;
        Assert.Equal(1.04m, row["ec_quant"]);

        var d = Riga("D", "MQ", 10, 10);
        d["ec_colli"] = 3m;
        d["ec_misura1"] = 100m;
        d["ec_misura2"] = 100m;
        Assert.Equal(3m, d["ec_quant"]);
    }

    [Fact]
    public void UnitaRifiutata_QuantitaZeroEMessaggio()
    {
        // KG is rejected: the quantity of 7 goes back to 0 and exactly one message names the unit.
        var row = Riga("V1", "KG", 10, 10, 7);
        row["ec_colli"] = 2m;
        Assert.Equal(0m, row["ec_quant"]);
        Assert.Single(_messaggi);
        Assert.Contains("KG", _messaggi[0]);
    }

    [Fact]
    public void ArrotondamentoVetrai_MultiploDi4()
    {
        // Rounds up to the next multiple of 4; a value already on one stays.
        Assert.Equal(28d, _entity.ArrotondamentoVetrai(25.3));
        Assert.Equal(24d, _entity.ArrotondamentoVetrai(24));
    }
}
