# Makes data.dat, the MS Access file of the register, from the files beside this script:
# schema.sql (the tables, run a statement at a time), rows.tsv (the dictionary rows, a row a line:
# the table's name, then its values, separated by tabs) and Реестр_шаблон.xlsx (the Excel template,
# stored in Шаблоны). It uses the provider the program uses: ACE 12.0, else JET 4.0, which exists
# only for 32-bit programs, so run it in 32-bit PowerShell:
#   %SystemRoot%\SysWOW64\WindowsPowerShell\v1.0\powershell.exe -ExecutionPolicy Bypass -File Data\make-data.ps1
# data.dat is made in the current folder, or at -Out.
param([string]$Out = (Join-Path (Get-Location) 'data.dat'))
$ErrorActionPreference = 'Stop'
$here = Split-Path -Parent $MyInvocation.MyCommand.Path
if (Test-Path $Out) { throw "$Out already exists" }

# Engine Type 5 is the Access 2000-2003 format, which both providers open.
$catalog = New-Object -ComObject ADOX.Catalog
$conStr = $null
foreach ($provider in 'Microsoft.ACE.OLEDB.12.0', 'Microsoft.Jet.OLEDB.4.0') {
    try {
        [void]$catalog.Create("Provider=$provider;Data Source=$Out;Jet OLEDB:Engine Type=5")
        $conStr = "Provider=$provider;Data Source=$Out"
        break
    } catch { }
}
if (-not $conStr) { throw 'Neither Microsoft.ACE.OLEDB.12.0 nor Microsoft.Jet.OLEDB.4.0 can make an Access file here' }
$catalog.ActiveConnection.Close()

$con = New-Object System.Data.OleDb.OleDbConnection $conStr
$con.Open()
function Run([string]$sql, [object[]]$values) {
    $cmd = $con.CreateCommand()
    $cmd.CommandText = $sql
    foreach ($value in $values) { [void]$cmd.Parameters.AddWithValue('?', $value) }
    [void]$cmd.ExecuteNonQuery()
}
$schema = [IO.File]::ReadAllText((Join-Path $here 'schema.sql'), [Text.Encoding]::UTF8)
foreach ($statement in $schema.Split(';')) {
    $sql = (@($statement -split "`n") | Where-Object { $_ -notmatch '^\s*--' }) -join "`n"
    if ($sql.Trim()) { Run $sql @() }
}
foreach ($line in [IO.File]::ReadAllLines((Join-Path $here 'rows.tsv'), [Text.Encoding]::UTF8)) {
    if (-not $line.Trim()) { continue }
    $fields = $line.Split("`t")
    $values = @($fields | Select-Object -Skip 1)
    Run ('INSERT INTO [{0}] VALUES ({1})' -f $fields[0], (@($values | ForEach-Object { '?' }) -join ', ')) $values
}
$template = Get-Item (Join-Path $here 'Реестр_шаблон.xlsx')
Run 'INSERT INTO Шаблоны (Название, Файл) VALUES (?, ?)' @($template.Name, [IO.File]::ReadAllBytes($template.FullName))
$con.Close()

# The program stores empty strings (a typed-in lessor has an empty region code, for one).
$catalog.ActiveConnection = $conStr
foreach ($table in $catalog.Tables) {
    if ($table.Type -ne 'TABLE') { continue }
    foreach ($column in $table.Columns) {
        if ($column.Type -eq 202 -or $column.Type -eq 203) { $column.Properties.Item('Jet OLEDB:Allow Zero Length').Value = $true }
    }
}
$catalog.ActiveConnection.Close()
Write-Output "Made $Out"
