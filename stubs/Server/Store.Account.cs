// Back-office server stand-in: what the account functions keep — each worker's yearly holiday and
// day-off allowances and daily hours, from which the user information page's balances are worked
// out, and the lookup of codes sent by mail.
namespace ObleVex.Server;

public partial class Store
{
    public List<Allowance> Allowances { get; set; } = new();

    public Allowance AllowanceOf(int company, string worker) =>
        Allowances.FirstOrDefault(a => a.Company == company && a.Worker == worker) ?? new Allowance();

    // A code issued for this purpose that has not expired; an expired one is dropped.
    public IssuedCode FindCode(string code, string purpose)
    {
        Codes.RemoveAll(c => c.Expires < DateTime.Now);
        return Codes.LastOrDefault(c => c.Code == code?.Trim() && c.Purpose == purpose);
    }

    // Minutes worked from each entry to the next exit between two days (an open entry of today
    // counts until now), and the minutes due on the working days (Monday to Friday) among them;
    // both from the worker's first clock-in on, if that is later.
    public (int Worked, int Due, DateTime From) Hours(int company, string worker, DateTime from, DateTime to)
    {
        int worked = 0, due = 0;
        var first = ClockIns.Where(c => c.Company == company && c.Worker == worker && c.App == "PRE").Select(c => c.Time.Date).DefaultIfEmpty(to.Date).Min();
        if (first > from) from = first;
        var daily = AllowanceOf(company, worker).DailyMinutes;
        for (var day = from.Date; day <= to.Date; day = day.AddDays(1))
        {
            if (day == DateTime.Today) worked += TodaySummary(company, worker).Minutes;
            else
            {
                DateTime? entry = null;
                foreach (var c in ClockInsOf(company, worker, day, day.AddDays(1)))
                    if (c.Type == "E") entry ??= c.Time;
                    else if (entry != null) { worked += (int)(c.Time - entry.Value).TotalMinutes; entry = null; }
            }
            if (day.DayOfWeek != DayOfWeek.Saturday && day.DayOfWeek != DayOfWeek.Sunday) due += daily;
        }
        return (worked, due, from);
    }
}

// Days of holidays (Holidays) and of days off (DaysOff): each as [given this year, taken this year,
// carried over from last year, taken of those carried].
public class Allowance
{
    public int Company { get; set; }
    public string Worker { get; set; }
    public int DailyMinutes { get; set; } = 480;
    public int[] Holidays { get; set; } = { 0, 0, 0, 0 };
    public int[] DaysOff { get; set; } = { 0, 0, 0, 0 };
    // Last day ("MM-dd") of the next year on which the carried-over days may still be taken.
    public string CarryUntil { get; set; } = "01-31";
}
