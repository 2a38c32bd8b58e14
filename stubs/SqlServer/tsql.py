"""T-SQL on SQLite, for the SQL Server stand-in (sqlserver.py beside this file).

SQL Server can't be had here, so the stand-in runs the project's T-SQL on SQLite.
This module rewrites only the T-SQL the project sends (and what db/ holds) into
SQLite, runs batches statement by statement (variables, IF/WHILE, BEGIN..END,
EXEC of procedures kept in the database) and types result columns the way SQL
Server would declare them, from the declared column types of the tables.
"""
import datetime
import decimal
import math
import re
import sqlite3
import threading
import uuid

PROC_TABLE = "__tds_procedures"
FUNC_TABLE = "__tds_functions"
VIEW_TYPES = "__tds_view_types"


class TsqlError(Exception):
    """An error reported to the client as an ERROR token (number, message)."""

    def __init__(self, number, message):
        Exception.__init__(self, message)
        self.number = number
        self.message = message


class ReturnSignal(Exception):
    def __init__(self, value):
        Exception.__init__(self)
        self.value = value


class LoopSignal(Exception):
    def __init__(self, kind):
        Exception.__init__(self)
        self.kind = kind


# ---------------------------------------------------------------- tokens

TOKEN_RE = re.compile(r"""
 (?P<ws>\s+)
|(?P<lc>--[^\n]*)
|(?P<bc>/\*.*?\*/)
|(?P<str>[Nn]?'(?:[^']|'')*')
|(?P<qid>\[(?:[^\]]|\]\])*\]|"(?:[^"]|"")*")
|(?P<bin>0[xX][0-9A-Fa-f]*)
|(?P<num>(?:\d+\.?\d*|\.\d+)(?:[eE][+-]?\d+)?)
|(?P<sysvar>@@\w+)
|(?P<var>@[\w#$@]+)
|(?P<id>[^\W\d][\w#$@]*|\#+[\w#$@]+)
|(?P<op><>|!=|<=|>=|!<|!>|\+=|-=|\*=|/=|\|\||[-+*/%=<>(),.;~&|^!:])
|(?P<other>.)
""", re.S | re.X)


class Tok(object):
    __slots__ = ("kind", "text")

    def __init__(self, kind, text):
        self.kind = kind
        self.text = text

    @property
    def up(self):
        return self.text.upper() if self.kind == "id" else None

    def __repr__(self):
        return "%s:%s" % (self.kind, self.text)


def tokenize(sql):
    toks = []
    for m in TOKEN_RE.finditer(sql):
        kind = m.lastgroup
        text = m.group()
        if kind in ("ws", "lc", "bc"):
            continue
        if kind == "str":
            if text[0] in "Nn":
                text = text[1:]
            text = text[1:-1].replace("''", "'")
        toks.append(Tok(kind, text))
    return toks


def quote_str(s):
    return "'" + s.replace("'", "''") + "'"


def tok_sql(t):
    if t.kind == "str":
        return quote_str(t.text)
    if t.kind == "bin":
        return "X'" + t.text[2:] + ("0" if len(t.text) % 2 else "") + "'"
    return t.text


def join_sql(toks):
    return " ".join(tok_sql(t) for t in toks)


def decl_text(toks):
    """A declared type as text, e.g. decimal(18,2)."""
    return "".join(tok_sql(t) if t.kind != "qid" else bare_name(t) for t in toks)


def is_kw(t, *words):
    return t is not None and t.kind == "id" and t.text.upper() in words


def is_op(t, *ops):
    return t is not None and t.kind == "op" and t.text in ops


def bare_name(t):
    """Identifier text without brackets or quotes."""
    if t.kind == "qid":
        return t.text[1:-1].replace("]]", "]").replace('""', '"')
    return t.text


def match_paren(toks, i):
    """Index of the ')' closing the '(' at i."""
    depth = 0
    for j in range(i, len(toks)):
        if is_op(toks[j], "("):
            depth += 1
        elif is_op(toks[j], ")"):
            depth -= 1
            if depth == 0:
                return j
    raise TsqlError(102, "Incorrect syntax: missing ')'.")


def split_commas(toks):
    parts, cur, depth = [], [], 0
    for t in toks:
        if is_op(t, "("):
            depth += 1
        elif is_op(t, ")"):
            depth -= 1
        if depth == 0 and is_op(t, ","):
            parts.append(cur)
            cur = []
        else:
            cur.append(t)
    parts.append(cur)
    return parts


def qualified_name(toks, i):
    """Reads a possibly dotted name at i; returns (last part, next index)."""
    parts = []
    while i < len(toks) and toks[i].kind in ("id", "qid"):
        parts.append(bare_name(toks[i]))
        if i + 1 < len(toks) and is_op(toks[i + 1], "."):
            i += 2
        else:
            i += 1
            break
    if not parts:
        raise TsqlError(102, "Incorrect syntax: a name was expected.")
    return parts[-1], i


# ---------------------------------------------------------------- types

def sql_kind(decl):
    """Maps a declared SQL type to the kind the TDS side sends."""
    d = (decl or "").lower().replace("[", "").replace("]", "").strip()
    if not d:
        return None
    if "bigint" in d:
        return ("bigint",)
    if "smallint" in d:
        return ("smallint",)
    if "tinyint" in d:
        return ("tinyint",)
    if "int" in d:
        return ("int",)
    if d.startswith("bit"):
        return ("bit",)
    if "money" in d:
        return ("money",)
    if "decimal" in d or "numeric" in d:
        m = re.search(r"\((\d+)\s*(?:,\s*(\d+))?\)", d)
        p = int(m.group(1)) if m else 18
        s = int(m.group(2)) if m and m.group(2) else 0
        return ("decimal", min(max(p, 1), 38), s)
    if "float" in d or "double" in d:
        return ("float",)
    if "real" in d:
        return ("real",)
    if "date" in d:
        return ("datetime",)
    if "binary" in d or "image" in d or "blob" in d or "rowversion" in d or "timestamp" in d:
        return ("varbinary",)
    return ("nvarchar",)


def is_text_decl(decl):
    return sql_kind(decl) == ("nvarchar",)


DT_FULL_RE = re.compile(r"^\d{4}-\d{2}-\d{2} \d{2}:\d{2}:\d{2}\.\d{3}$")


def fmt_dt(d):
    if isinstance(d, datetime.datetime):
        return d.strftime("%Y-%m-%d %H:%M:%S.") + "%03d" % (d.microsecond // 1000)
    return d.strftime("%Y-%m-%d") + " 00:00:00.000"


def parse_dt(v):
    """A T-SQL datetime from text (ISO forms, yyyymmdd, dd/mm/yyyy)."""
    if isinstance(v, datetime.datetime):
        return v
    if not isinstance(v, str):
        raise ValueError("not a date")
    s = v.strip()
    if not s:
        return datetime.datetime(1900, 1, 1)  # SQL Server reads '' as 1900-01-01
    # as SQL Server, month, day, minutes and seconds may have one digit ('2024-3-5 9:7:0')
    s = re.sub(r"^(\d{4})-(\d{1,2})-(\d{1,2})", lambda g: "%s-%02d-%02d" % (g.group(1), int(g.group(2)), int(g.group(3))), s)
    s = re.sub(r"([ T]\d{1,2}):(\d{1,2})(?::(\d{1,2}))?(?=$|[.,])",
               lambda g: "%s:%02d" % (g.group(1), int(g.group(2))) + (":%02d" % int(g.group(3)) if g.group(3) else ""), s)
    m = re.match(r"^(\d{4})-?(\d{2})-?(\d{2})(?:[ T](\d{1,2}):(\d{2})(?::(\d{2})(?:[.,](\d{1,7}))?)?)?$", s)
    if m:
        y, mo, d = int(m.group(1)), int(m.group(2)), int(m.group(3))
    else:
        m = re.match(r"^(\d{1,2})[/.-](\d{1,2})[/.-](\d{4})(?:[ T](\d{1,2}):(\d{2})(?::(\d{2})(?:[.,](\d{1,7}))?)?)?$", s)
        if not m:
            raise ValueError("Conversion failed when converting date and/or time from character string.")
        d, mo, y = int(m.group(1)), int(m.group(2)), int(m.group(3))
    hh = int(m.group(4) or 0)
    mi = int(m.group(5) or 0)
    ss = int(m.group(6) or 0)
    frac = (m.group(7) or "0")[:6].ljust(6, "0")
    return datetime.datetime(y, mo, d, hh, mi, ss, int(frac))


def convert_value(kind, v):
    """Converts a SQLite value to the Python value of a column kind; raises ValueError."""
    if v is None:
        return None
    k = kind[0]
    if k in ("int", "bigint", "smallint", "tinyint"):
        if isinstance(v, float):
            if not v.is_integer():
                raise ValueError
            v = int(v)
        elif isinstance(v, str):
            v = int(v.strip())
        elif not isinstance(v, int):
            raise ValueError
        lim = {"int": 2 ** 31, "bigint": 2 ** 63, "smallint": 2 ** 15, "tinyint": 256}[k]
        lo = 0 if k == "tinyint" else -lim
        if not lo <= v < lim:
            raise ValueError
        return v
    if k == "bit":
        if isinstance(v, (int, float)):
            return v != 0
        if isinstance(v, str) and v.strip().lower() in ("0", "1", "true", "false"):
            return v.strip().lower() in ("1", "true")
        raise ValueError
    if k in ("decimal", "money"):
        if isinstance(v, bytes):
            raise ValueError
        scale = kind[2] if k == "decimal" else 4
        try:
            dv = decimal.Decimal(str(v).strip())
        except decimal.InvalidOperation:
            raise ValueError
        return dv.quantize(decimal.Decimal(1).scaleb(-scale), rounding=decimal.ROUND_HALF_UP)
    if k in ("float", "real"):
        if isinstance(v, bytes):
            raise ValueError
        return float(v)
    if k == "datetime":
        return parse_dt(v)
    if k == "varbinary":
        if not isinstance(v, bytes):
            raise ValueError
        return v
    return to_text(v)


def to_text(v):
    if v is None:
        return None
    if isinstance(v, bytes):
        return "0x" + v.hex().upper()
    if isinstance(v, float) and v.is_integer() and abs(v) < 1e15:
        return str(int(v))
    return str(v)


def infer_kind(vals):
    nonnull = [v for v in vals if v is not None]
    if not nonnull:
        return ("nvarchar",)
    types = set(type(v) for v in nonnull)
    if types == {int}:
        if all(-2 ** 31 <= v < 2 ** 31 for v in nonnull):
            return ("int",)
        return ("bigint",)
    if types <= {int, float}:
        return ("float",)
    if types == {str} and all(DT_FULL_RE.match(v) for v in nonnull):
        return ("datetime",)
    if types == {bytes}:
        return ("varbinary",)
    return ("nvarchar",)


def coerce_to_decl(decl, v):
    """A value given to a variable or parameter of declared type decl, as SQLite stores it."""
    if v is None or not decl:
        return v
    kind = sql_kind(decl)
    if isinstance(v, str) and not v.strip() and kind[0] in ("int", "bigint", "smallint", "tinyint", "float", "real"):
        return 0  # SQL Server reads a blank string as 0 for these types
    try:
        if kind[0] in ("int", "bigint", "smallint", "tinyint"):
            return int(float(v)) if not isinstance(v, int) else v
        if kind[0] == "bit":
            return 1 if convert_value(("bit",), v) else 0
        if kind[0] in ("decimal", "money", "float", "real"):
            return float(v) if not isinstance(v, (int, float)) else v
        if kind[0] == "datetime":
            return fmt_dt(parse_dt(v))
        if kind[0] == "nvarchar":
            return to_text(v)
    except (ValueError, TypeError):
        raise TsqlError(245, "Conversion failed when converting the value '%s' to data type %s." % (v, decl))
    return v


# ---------------------------------------------------------------- SQL functions

def _f_getdate():
    return fmt_dt(datetime.datetime.now())


def _f_newid():
    return str(uuid.uuid4()).upper()


DATEPARTS = {
    "year": "year", "yy": "year", "yyyy": "year",
    "quarter": "quarter", "qq": "quarter", "q": "quarter",
    "month": "month", "mm": "month", "m": "month",
    "dayofyear": "dayofyear", "dy": "dayofyear", "y": "dayofyear",
    "day": "day", "dd": "day", "d": "day",
    "week": "week", "wk": "week", "ww": "week",
    "weekday": "weekday", "dw": "weekday", "w": "weekday",
    "hour": "hour", "hh": "hour",
    "minute": "minute", "mi": "minute", "n": "minute",
    "second": "second", "ss": "second", "s": "second",
    "millisecond": "millisecond", "ms": "millisecond",
}


def _part(p):
    try:
        return DATEPARTS[str(p).lower()]
    except KeyError:
        raise ValueError("'%s' is not a recognized datepart option." % p)


def _add_months(d, n):
    mo = d.month - 1 + n
    y = d.year + mo // 12
    mo = mo % 12 + 1
    import calendar
    day = min(d.day, calendar.monthrange(y, mo)[1])
    return d.replace(year=y, month=mo, day=day)


def _f_dateadd(part, n, d):
    if n is None or d is None:
        return None
    part = _part(part)
    d = parse_dt(d)
    n = int(n)
    if part == "year":
        d = _add_months(d, 12 * n)
    elif part == "quarter":
        d = _add_months(d, 3 * n)
    elif part == "month":
        d = _add_months(d, n)
    elif part in ("day", "dayofyear", "weekday"):
        d = d + datetime.timedelta(days=n)
    elif part == "week":
        d = d + datetime.timedelta(weeks=n)
    elif part == "hour":
        d = d + datetime.timedelta(hours=n)
    elif part == "minute":
        d = d + datetime.timedelta(minutes=n)
    elif part == "second":
        d = d + datetime.timedelta(seconds=n)
    else:
        d = d + datetime.timedelta(milliseconds=n)
    return fmt_dt(d)


def _f_datediff(part, a, b):
    if a is None or b is None:
        return None
    part = _part(part)
    a, b = parse_dt(a), parse_dt(b)
    if part == "year":
        return b.year - a.year
    if part == "quarter":
        return (b.year - a.year) * 4 + (b.month - 1) // 3 - (a.month - 1) // 3
    if part == "month":
        return (b.year - a.year) * 12 + b.month - a.month
    days = (b.date() - a.date()).days
    if part in ("day", "dayofyear", "weekday"):
        return days
    if part == "week":
        sa = a.date() - datetime.timedelta(days=(a.weekday() + 1) % 7)
        sb = b.date() - datetime.timedelta(days=(b.weekday() + 1) % 7)
        return (sb - sa).days // 7
    if part == "hour":
        return days * 24 + b.hour - a.hour
    if part == "minute":
        return (days * 24 + b.hour - a.hour) * 60 + b.minute - a.minute
    secs = ((days * 24 + b.hour - a.hour) * 60 + b.minute - a.minute) * 60 + b.second - a.second
    if part == "second":
        return secs
    return secs * 1000 + b.microsecond // 1000 - a.microsecond // 1000


def _f_datepart(part, d):
    if d is None:
        return None
    part = _part(part)
    d = parse_dt(d)
    if part == "quarter":
        return (d.month - 1) // 3 + 1
    if part == "dayofyear":
        return d.timetuple().tm_yday
    if part == "weekday":
        return (d.weekday() + 1) % 7 + 1
    if part == "week":
        jan1 = datetime.date(d.year, 1, 1)
        return ((d.date() - jan1).days + (jan1.weekday() + 1) % 7) // 7 + 1
    if part == "millisecond":
        return d.microsecond // 1000
    return getattr(d, part)


DT_STYLES = {
    101: "%m/%d/%Y", 1: "%m/%d/%y", 103: "%d/%m/%Y", 3: "%d/%m/%y", 104: "%d.%m.%Y", 4: "%d.%m.%y",
    105: "%d-%m-%Y", 5: "%d-%m-%y", 102: "%Y.%m.%d", 111: "%Y/%m/%d", 112: "%Y%m%d",
    108: "%H:%M:%S", 8: "%H:%M:%S", 23: "%Y-%m-%d", 120: "%Y-%m-%d %H:%M:%S", 20: "%Y-%m-%d %H:%M:%S",
}


def _convert(decl, v, style=None):
    if v is None:
        return None
    kind = sql_kind(decl)
    k = kind[0]
    try:
        if k == "nvarchar":
            if isinstance(v, str) and DT_FULL_RE.match(v):
                d = parse_dt(v)
                style = int(style or 0)
                if style in (0, 100):
                    s = "%s %2d %d %2d:%02d%s" % (d.strftime("%b"), d.day, d.year, d.hour % 12 or 12, d.minute,
                                                   "AM" if d.hour < 12 else "PM")
                elif style in DT_STYLES:
                    s = d.strftime(DT_STYLES[style])
                elif style in (121, 21):
                    s = fmt_dt(d)
                elif style in (126, 127):
                    s = fmt_dt(d).replace(" ", "T")
                else:
                    s = v
            else:
                s = to_text(v)
            m = re.search(r"\((\d+)\)", decl)
            if m:
                s = s[:int(m.group(1))]
            elif re.search(r"char", decl, re.I) and "max" not in decl.lower():
                s = s[:30]
            return s
        if k == "datetime":
            if isinstance(v, (int, float)):
                return fmt_dt(datetime.datetime(1900, 1, 1) + datetime.timedelta(days=v))
            d = parse_dt(v)
            if decl.strip().lower().strip("[]") == "date":
                d = datetime.datetime(d.year, d.month, d.day)
            return fmt_dt(d)
        if k in ("int", "bigint", "smallint", "tinyint"):
            if isinstance(v, str):
                v = v.strip()
                return int(v) if re.match(r"^[-+]?\d+$", v) else int(decimal.Decimal(v))
            return int(v)
        if k == "bit":
            return 1 if convert_value(("bit",), v) else 0
        if k in ("decimal", "money"):
            dv = convert_value(kind, v)
            return int(dv) if dv == dv.to_integral_value() and kind[-1] == 0 else float(dv)
        if k in ("float", "real"):
            return float(v)
        if k == "varbinary":
            return v if isinstance(v, bytes) else to_text(v).encode("utf-8")
    except (ValueError, TypeError, decimal.InvalidOperation):
        pass
    raise ValueError("Conversion failed when converting the value '%s' to data type %s." % (v, decl))


def _f_cast(v, decl):
    return _convert(decl, v)


def _f_len(s):
    return None if s is None else len(to_text(s).rstrip(" "))


def _f_charindex(sub, s, start=1):
    if sub is None or s is None:
        return None
    return to_text(s).lower().find(to_text(sub).lower(), max(int(start or 1), 1) - 1) + 1


def _f_left(s, n):
    return None if s is None or n is None else to_text(s)[:max(int(n), 0)]


def _f_right(s, n):
    if s is None or n is None:
        return None
    s = to_text(s)
    n = int(n)
    return s[len(s) - n:] if n > 0 else ""


def _f_stuff(s, start, length, repl):
    if s is None:
        return None
    s = to_text(s)
    start = int(start) - 1
    return s[:start] + (to_text(repl) or "") + s[start + int(length):]


def _f_replicate(s, n):
    return None if s is None or n is None else to_text(s) * max(int(n), 0)


def _f_space(n):
    return None if n is None else " " * max(int(n), 0)


def _f_concat(*args):
    return "".join(to_text(a) for a in args if a is not None)


def _f_isnumeric(v):
    if v is None:
        return 0
    try:
        float(to_text(v).strip())
        return 1
    except ValueError:
        return 0


def _like_rx(pattern):
    """A LIKE pattern as a regular expression: % _ and [set] / [^set] classes."""
    rx, i = "", 0
    while i < len(pattern):
        ch = pattern[i]
        j = pattern.find("]", i + 2) if ch == "[" else -1
        if ch == "%":
            rx += ".*"
        elif ch == "_":
            rx += "."
        elif j > 0:
            body = pattern[i + 1:j]
            neg = body.startswith("^")
            rx += "[" + ("^" if neg else "") + body[1 if neg else 0:].replace("\\", "\\\\") + "]"
            i = j
        else:
            rx += re.escape(ch)
        i += 1
    return rx


def _f_patindex(pattern, s):
    if pattern is None or s is None:
        return None
    text = to_text(s)
    if not re.match("^" + _like_rx(pattern) + "$", text, re.I | re.S):
        return 0
    if not pattern.startswith("%"):
        return 1
    inner = pattern.lstrip("%")
    m = re.search(_like_rx(inner) + ("$" if not inner.endswith("%") else ""), text, re.I | re.S)
    return m.start() + 1 if m else 0


NET_DATE_TOKENS = [("yyyy", "%Y"), ("yy", "%y"), ("MMMM", "%B"), ("MMM", "%b"), ("MM", "%m"), ("dddd", "%A"),
                   ("ddd", "%a"), ("dd", "%d"), ("HH", "%H"), ("hh", "%I"), ("mm", "%M"), ("ss", "%S"), ("tt", "%p")]


def _f_format(v, fmt, culture=None):
    if v is None or fmt is None:
        return None
    if isinstance(v, str):
        d = parse_dt(v)
        out, i = "", 0
        while i < len(fmt):
            for net, py in NET_DATE_TOKENS:
                if fmt.startswith(net, i):
                    out += d.strftime(py)
                    i += len(net)
                    break
            else:
                if fmt.startswith("fff", i):
                    out += "%03d" % (d.microsecond // 1000)
                    i += 3
                elif fmt[i] in "dMHhms":
                    out += str({"d": d.day, "M": d.month, "H": d.hour, "h": d.hour % 12 or 12,
                                "m": d.minute, "s": d.second}[fmt[i]])
                    i += 1
                else:
                    out += fmt[i]
                    i += 1
        return out
    m = re.match(r"^[NnFf](\d*)$", fmt)
    if m:
        digits = int(m.group(1) or 2)
        return ("{:,.%df}" % digits if fmt[0] in "Nn" else "{:.%df}" % digits).format(float(v))
    m = re.match(r"^[#0,]*0?(?:\.(0+))?$", fmt)
    if m:
        return ("{:.%df}" % len(m.group(1) or "")).format(float(v))
    return to_text(v)


def _f_year(d):
    return None if d is None else parse_dt(d).year


def _f_month(d):
    return None if d is None else parse_dt(d).month


def _f_day(d):
    return None if d is None else parse_dt(d).day


# geography values are kept as WKT text 'POINT(<longitude> <latitude>)'; distances in metres on a sphere
# of the mean earth radius (SQL Server measures on the WGS 84 ellipsoid: within 0.5%)
POINT_RE = re.compile(r"^\s*POINT\s*\(\s*([-+\d.eE]+)\s+([-+\d.eE]+)\s*\)\s*$", re.I)


def _geo_wkt(lng, lat):
    if not -90 <= lat <= 90:
        raise ValueError("Latitude values must be between -90 and 90 degrees.")
    return "POINT(%r %r)" % (float(lng), float(lat))


def _geo_parse(g):
    m = POINT_RE.match(g or "")
    if not m:
        raise ValueError("The geography value is not a POINT: %s" % g)
    return float(m.group(1)), float(m.group(2))


def _f_geo_point(lat, lng, srid=4326):
    return None if lat is None or lng is None else _geo_wkt(float(lng), float(lat))


def _f_geo_text(wkt, srid=4326):
    return None if wkt is None else _geo_wkt(*_geo_parse(wkt))


def _f_geo_distance(a, b):
    if a is None or b is None:
        return None
    (lng1, lat1), (lng2, lat2) = _geo_parse(a), _geo_parse(b)
    p1, p2 = math.radians(lat1), math.radians(lat2)
    h = math.sin((p2 - p1) / 2) ** 2 + math.cos(p1) * math.cos(p2) * math.sin(math.radians(lng2 - lng1) / 2) ** 2
    return 2 * 6371008.8 * math.asin(min(1.0, math.sqrt(h)))


# full-text search (CONTAINSTABLE / FREETEXTTABLE): the words of a text are its runs of letters and digits, compared
# case-insensitively; the rank of a row is how often the query's terms occur in its text columns (0 = no match)
def _ft_words(text):
    return re.findall(r"\w+", (text or "").lower())


def _ft_hits(term, cols):
    """Occurrences of a term ("a phrase", a word, or a prefix*) in the word lists of the columns."""
    words = _ft_words(term)
    if not words:
        return 0
    prefix = term.strip().strip('"').endswith("*")
    n = 0
    for ws in cols:
        for i in range(len(ws) - len(words) + 1):
            last = len(words) - 1
            if ws[i:i + last] == words[:last] and (ws[i + last].startswith(words[last]) if prefix else ws[i + last] == words[last]):
                n += 1
    return n


FT_TOKEN_RE = re.compile(r'\s*("[^"]*"|\(|\)|&!|&|\||!|[^\s()&|!"]+)')


def _ft_contains(query, cols):
    """A CONTAINS condition: terms with AND (&), OR (|), AND NOT (&!), NOT and parentheses; answers its rank."""
    toks = [m.group(1) for m in FT_TOKEN_RE.finditer(query)]
    pos = [0]

    def peek():
        return toks[pos[0]].upper() if pos[0] < len(toks) else None

    def term():
        t = toks[pos[0]]
        pos[0] += 1
        if t == "(":
            r = disj()
            pos[0] += 1
            return r
        if t.upper() in ("NOT", "!"):
            return 0 if term() else 1
        return _ft_hits(t, cols)

    def conj():
        r = term()
        while peek() in ("AND", "&", "&!"):
            neg = toks[pos[0]] == "&!"
            pos[0] += 1
            if peek() == "NOT":
                neg = True
                pos[0] += 1
            b = term()
            r = (r if not b else 0) if neg else (r + b if r and b else 0)
        return r

    def disj():
        r = conj()
        while peek() in ("OR", "|"):
            pos[0] += 1
            r += conj()
        return r

    return disj() if toks else 0


def _f_fulltext(kind, query, *texts):
    cols = [_ft_words(to_text(t)) for t in texts]
    if kind == "C":
        return _ft_contains(query or "", cols)
    return sum(_ft_hits(w, cols) for w in set(_ft_words(query)))



UDF_ERROR = threading.local()


def _guard(f):
    def g(*a):
        try:
            return f(*a)
        except (ValueError, TypeError, ArithmeticError) as e:
            UDF_ERROR.message = str(e) or "Conversion failed."
            raise
    return g


FUNCTIONS = [
    ("getdate", 0, _f_getdate, False), ("sysdatetime", 0, _f_getdate, False), ("getutcdate", 0,
                                                                               lambda: fmt_dt(datetime.datetime.utcnow()), False),
    ("newid", 0, _f_newid, False), ("dateadd", 3, _f_dateadd, True), ("datediff", 3, _f_datediff, True),
    ("datepart", 2, _f_datepart, True), ("convert", 2, _convert, True), ("convert", 3, _convert, True),
    ("t_cast", 2, _f_cast, True), ("len", 1, _f_len, True), ("charindex", 2, _f_charindex, True),
    ("charindex", 3, _f_charindex, True), ("t_left", 2, _f_left, True), ("t_right", 2, _f_right, True),
    ("stuff", 4, _f_stuff, True), ("replicate", 2, _f_replicate, True), ("space", 1, _f_space, True),
    ("concat", -1, _f_concat, True), ("isnumeric", 1, _f_isnumeric, True), ("patindex", 2, _f_patindex, True),
    ("t_format", 2, _f_format, True), ("t_format", 3, _f_format, True), ("year", 1, _f_year, True),
    ("month", 1, _f_month, True), ("day", 1, _f_day, True),
    ("nchar", 1, lambda n: None if n is None else chr(int(n)), True),
    ("geography_point", -1, _f_geo_point, True), ("geography_stpointfromtext", -1, _f_geo_text, True),
    ("geography_stgeomfromtext", -1, _f_geo_text, True), ("geography_parse", 1, _f_geo_text, True),
    ("geography_stdistance", 2, _f_geo_distance, True), ("t_fulltext", -1, _f_fulltext, True),
    ("geography_lat", 1, lambda g: None if g is None else _geo_parse(g)[1], True),
    ("geography_long", 1, lambda g: None if g is None else _geo_parse(g)[0], True),
]


def register_functions(conn):
    for name, n, f, det in FUNCTIONS:
        conn.create_function(name, n, _guard(f), deterministic=det)


# ---------------------------------------------------------------- schema

class Schema(object):
    """Declared column types of the tables and views, read back from SQLite."""

    def __init__(self):
        self.lock = threading.Lock()
        self.gen = 0
        self.loaded = -1
        self.tables = {}

    def bump(self):
        with self.lock:
            self.gen += 1

    def refresh(self, conn):
        with self.lock:
            if self.loaded == self.gen:
                return
            gen = self.gen
        tables = {}
        extra = {}
        try:
            for view, col, decl in conn.execute("SELECT view, col, decl FROM %s" % VIEW_TYPES).fetchall():
                extra[(view.lower(), col.lower())] = decl
        except sqlite3.Error:
            pass
        for (name,) in conn.execute("SELECT name FROM sqlite_master WHERE type IN ('table','view')").fetchall():
            cols = {}
            try:
                info = conn.execute("PRAGMA table_info(%s)" % quote_ident(name)).fetchall()
            except sqlite3.Error:
                info = []
            for row in info:
                decl = row[2] or extra.get((name.lower(), row[1].lower()), "")
                cols[row[1].lower()] = decl
            tables[name.lower()] = cols
        with self.lock:
            self.tables, self.loaded = tables, gen

    def decl(self, col, tables):
        """The declared type of col in the first of the statement's tables that has it."""
        col = col.lower()
        for t in tables:
            d = self.tables.get(t, {}).get(col)
            if d:
                return d
        return None


def quote_ident(name):
    return '"' + name.replace('"', '""') + '"'


# ---------------------------------------------------------------- statements

STMT_START = {"SELECT", "INSERT", "UPDATE", "DELETE", "DECLARE", "SET", "EXEC", "EXECUTE", "IF", "ELSE", "BEGIN",
              "END", "WHILE", "RETURN", "PRINT", "CREATE", "DROP", "ALTER", "TRUNCATE", "COMMIT", "ROLLBACK",
              "BREAK", "CONTINUE", "WITH", "USE", "RAISERROR", "THROW"}


def stmt_end(toks, i):
    """Index just past the statement starting at i (T-SQL needs no ';')."""
    first = toks[i].up or toks[i].text
    depth = case = 0
    seen_set = seen_body = False
    j = i
    n = len(toks)
    while j < n:
        t = toks[j]
        if is_op(t, "("):
            depth += 1
        elif is_op(t, ")"):
            depth -= 1
        elif depth == 0 and is_op(t, ";"):
            break
        elif t.kind == "id":
            u = t.text.upper()
            if u == "CASE":
                case += 1
            elif u == "END" and case > 0:
                case -= 1
            elif depth == 0 and j > i and u in STMT_START:
                prev = toks[j - 1]
                if u == "ELSE" and case > 0:
                    pass
                elif u == "SELECT" and (is_kw(prev, "UNION", "ALL", "EXCEPT", "INTERSECT") or is_op(prev, "(")):
                    pass
                elif u in ("SELECT", "EXEC", "EXECUTE") and first == "INSERT" and not seen_body:
                    seen_body = True
                elif u in ("SELECT", "INSERT", "UPDATE", "DELETE") and first == "WITH" and not seen_body:
                    seen_body = True
                elif u == "SET" and first == "UPDATE" and not seen_set:
                    seen_set = True
                elif u == "WITH" and j + 1 < n and is_op(toks[j + 1], "("):
                    pass
                elif u == "SELECT" and first in ("CREATE", "ALTER"):
                    pass
                else:
                    break
            elif depth == 0 and u == "VALUES" and first == "INSERT":
                seen_body = True
        j += 1
    return j


def expr_end(toks, i):
    """End of an IF/WHILE condition: the next statement keyword at depth 0."""
    depth = case = 0
    j = i
    while j < len(toks):
        t = toks[j]
        if is_op(t, "("):
            depth += 1
        elif is_op(t, ")"):
            depth -= 1
        elif depth == 0 and is_op(t, ";"):
            break
        elif t.kind == "id":
            u = t.text.upper()
            if u == "CASE":
                case += 1
            elif u == "END" and case > 0:
                case -= 1
            elif u == "ELSE" and case > 0:
                pass
            elif depth == 0 and u in STMT_START:
                break
        j += 1
    return j


def parse_block(toks, i=0, until_end=False):
    nodes = []
    n = len(toks)
    while i < n:
        if is_op(toks[i], ";"):
            i += 1
            continue
        if until_end and is_kw(toks[i], "END"):
            return nodes, i + 1
        node, i = parse_statement(toks, i)
        if node is not None:
            nodes.append(node)
    if until_end:
        raise TsqlError(102, "Incorrect syntax: BEGIN without END.")
    return nodes, i


def parse_statement(toks, i):
    n = len(toks)
    t = toks[i]
    u = t.up
    nxt = toks[i + 1] if i + 1 < n else None
    if u == "BEGIN":
        if is_kw(nxt, "TRAN", "TRANSACTION"):
            i += 2
            if i < n and toks[i].kind in ("id", "qid") and toks[i].up not in STMT_START:
                i += 1
            return ("tran", "BEGIN"), i
        body, i = parse_block(toks, i + 1, until_end=True)
        return ("block", body), i
    if u in ("COMMIT", "ROLLBACK"):
        i += 1
        if i < n and is_kw(toks[i], "TRAN", "TRANSACTION", "WORK"):
            i += 1
            if i < n and toks[i].kind in ("id", "qid") and toks[i].up not in STMT_START:
                i += 1
        return ("tran", u), i
    if u in ("IF", "WHILE"):
        e = expr_end(toks, i + 1)
        cond = toks[i + 1:e]
        while e < n and is_op(toks[e], ";"):
            e += 1
        if e >= n:
            raise TsqlError(102, "Incorrect syntax near '%s'." % t.text)
        body, j = parse_statement(toks, e)
        if u == "WHILE":
            return ("while", cond, body), j
        k = j
        while k < n and is_op(toks[k], ";"):
            k += 1
        other = None
        if k < n and is_kw(toks[k], "ELSE"):
            other, j = parse_statement(toks, k + 1)
        return ("if", cond, body, other), j
    if u in ("BREAK", "CONTINUE"):
        return ("loop", u), i + 1
    if u == "RETURN":
        e = expr_end(toks, i + 1)
        return ("return", toks[i + 1:e]), e
    if u == "USE":
        return None, i + 2
    e = stmt_end(toks, i)
    body = toks[i:e]
    if u == "DECLARE":
        return ("declare", body[1:]), e
    if u == "SET" and nxt is not None and nxt.kind == "var":
        return ("set", body[1:]), e
    if u == "SET":
        return ("setopt", body[1:]), e
    if u in ("EXEC", "EXECUTE"):
        return ("exec", body[1:]), e
    if u == "PRINT":
        return None, e
    if u in ("RAISERROR", "THROW"):
        return ("raise", body), e
    if u in ("CREATE", "ALTER"):
        k = i + 1
        if is_kw(toks[k] if k < n else None, "OR"):
            k += 2
        what = toks[k].up if k < n else None
        if what in ("PROC", "PROCEDURE", "VIEW", "FUNCTION", "TRIGGER"):
            return ("create_" + ("proc" if what.startswith("PROC") else what.lower()), toks[i:]), n
    return ("sql", body), e


# ---------------------------------------------------------------- rewriting

# words that may follow a table in FROM and are not its alias
ALIAS_STOP = {"WHERE", "JOIN", "INNER", "LEFT", "RIGHT", "FULL", "CROSS", "OUTER", "ON", "ORDER", "GROUP", "HAVING",
              "UNION", "EXCEPT", "INTERSECT", "WITH", "OPTION", "FOR"}

TEXT_FUNCS = {"upper", "lower", "ltrim", "rtrim", "trim", "substring", "substr", "t_left", "t_right", "replace",
              "t_format", "newid", "concat", "replicate", "space", "stuff", "char", "nchar"}


class Rewriter(object):
    """Turns the tokens of one T-SQL statement into SQLite SQL plus named parameters."""

    def __init__(self, session, scope):
        self.session = session
        self.scope = scope
        self.params = {}
        self.tables = []

    def rewrite(self, toks):
        toks = self.fulltext(self.table_functions(list(toks)))
        self.tables = tables_of(toks)
        self.session.schema.refresh(self.session.conn)
        toks = self.basic(list(toks))
        toks = self.geography(toks)
        toks = self.functions(toks)
        toks = self.dates(toks)
        toks = self.tops(toks)
        toks = self.concat(toks)
        return self.nocase(toks)

    # CONTAINSTABLE/FREETEXTTABLE(T, * | col | (cols), 'query' [, LANGUAGE l] [, top n]): the rows of T whose text
    # columns match, as ([KEY] = T's primary key, [RANK])
    def fulltext(self, toks):
        out = []
        i = 0
        while i < len(toks):
            t = toks[i]
            kind = {"CONTAINSTABLE": "C", "FREETEXTTABLE": "F"}.get(t.up)
            if kind is None or not is_op(toks[i + 1] if i + 1 < len(toks) else None, "("):
                out.append(t)
                i += 1
                continue
            close = match_paren(toks, i + 1)
            args = split_commas(toks[i + 2:close])
            table = bare_name(args[0][-1])
            info = self.session.conn.execute("PRAGMA table_info(%s)" % quote_ident(table)).fetchall()
            if not info:
                raise TsqlError(208, "Invalid object name '%s'." % table)
            key = next((r[1] for r in info if r[5] == 1), "rowid")
            named = [bare_name(c) for c in args[1] if c.kind in ("id", "qid")]
            cols = named or [r[1] for r in info if is_text_decl(r[2])]
            rank = "t_fulltext('%s', %s, %s)" % (kind, join_sql(args[2]), ", ".join(quote_ident(c) for c in cols))
            out.extend(tokenize("(SELECT %s AS [KEY], %s AS [RANK] FROM %s WHERE %s > 0)"
                                % (quote_ident(key), rank, quote_ident(table), rank)))
            i = close + 1
        return out

    # inline table-valued functions: name(args) in FROM becomes the function's SELECT on those args
    def table_functions(self, toks, depth=0):
        funcs = self.session.table_functions()
        if not funcs:
            return toks
        out = []
        i = 0
        while i < len(toks):
            t = toks[i]
            f = funcs.get(bare_name(t).lower()) if t.kind in ("id", "qid") else None
            if f is None or not is_op(toks[i + 1] if i + 1 < len(toks) else None, "(") or depth > 32:
                out.append(t)
                i += 1
                continue
            if len(out) > 1 and is_op(out[-1], ".") and out[-2].kind in ("id", "qid"):
                del out[-2:]
            close = match_paren(toks, i + 1)
            args = dict(zip(f[0], [a for a in split_commas(toks[i + 2:close]) if a]))
            body = []
            for b in tokenize(f[1]):
                key = b.text[1:].lower() if b.kind == "var" else None
                body.extend([Tok("op", "(")] + args[key] + [Tok("op", ")")] if key in args else [b])
            out.extend([Tok("op", "(")] + self.table_functions(body, depth + 1) + [Tok("op", ")")])
            nxt = toks[close + 1] if close + 1 < len(toks) else None
            if not (is_kw(nxt, "AS") or (nxt is not None and nxt.kind in ("id", "qid") and nxt.up not in ALIAS_STOP)):
                out.extend([Tok("id", "AS"), Tok("id", quote_ident(bare_name(t)))])
            i = close + 1
        return out

    # SQL Server compares text case-insensitively (CI collation); so do literals and text parameters here
    def nocase(self, toks):
        out = []
        for t in toks:
            alias = t.kind == "str" and out and out[-1].up == "AS"  # AS 'name' is a column alias
            out.append(t)
            if (t.kind == "str" and not alias) or (t.kind == "raw" and isinstance(self.params.get(t.text[1:]), str)):
                out.extend([Tok("id", "COLLATE"), Tok("id", "NOCASE")])
        return out

    # names, hints, variables
    def basic(self, toks):
        out = []
        i = 0
        n = len(toks)
        while i < n:
            t = toks[i]
            u = t.up
            nxt = toks[i + 1] if i + 1 < n else None
            if (u == "DBO" or (t.kind == "qid" and t.text.lower() == "[dbo]")) and is_op(nxt, "."):
                if out and is_op(out[-1], "."):
                    out.pop()
                    if out and out[-1].kind in ("id", "qid"):
                        out.pop()
                i += 2
                continue
            if u == "WITH" and is_op(nxt, "(") and out and (out[-1].kind in ("id", "qid")):
                i = match_paren(toks, i + 1) + 1
                continue
            if t.kind == "sysvar":
                out.extend(self.sysvar(t))
                i += 1
                continue
            if t.kind == "var":
                out.append(self.var(t.text))
                i += 1
                continue
            if u == "CURRENT_TIMESTAMP":
                out.extend([Tok("id", "getdate"), Tok("op", "("), Tok("op", ")")])
                i += 1
                continue
            out.append(t)
            i += 1
        return out

    def var(self, name):
        key = name[1:].lower()
        if key not in self.scope:
            raise TsqlError(137, 'Must declare the scalar variable "%s".' % name)
        pname = "v_" + re.sub(r"\W", "_", key)
        self.params[pname] = self.scope[key][1]
        return Tok("raw", ":" + pname)

    def sysvar(self, t):
        u = t.text.upper()
        s = self.session
        if u == "@@IDENTITY":
            return [Tok("id", "last_insert_rowid"), Tok("op", "("), Tok("op", ")")]
        if u == "@@ROWCOUNT":
            self.params["s_rowcount"] = s.rowcount
            return [Tok("raw", ":s_rowcount")]
        if u == "@@TRANCOUNT":
            return [Tok("num", str(s.trancount))]
        if u in ("@@ERROR", "@@FETCH_STATUS", "@@NESTLEVEL"):
            return [Tok("num", "0")]
        if u == "@@SPID":
            return [Tok("num", str(s.spid))]
        if u == "@@VERSION":
            return [Tok("str", "Microsoft SQL Server stand-in (SQLite %s)" % sqlite3.sqlite_version)]
        if u in ("@@SERVERNAME", "@@SERVICENAME"):
            return [Tok("str", "MSSQLSERVER")]
        if u == "@@LANGUAGE":
            return [Tok("str", "us_english")]
        if u == "@@MAX_PRECISION":
            return [Tok("num", "38")]
        if u in ("@@OPTIONS", "@@DATEFIRST", "@@LOCK_TIMEOUT", "@@TEXTSIZE"):
            return [Tok("num", {"@@DATEFIRST": "7", "@@LOCK_TIMEOUT": "-1", "@@TEXTSIZE": "2147483647"}.get(u, "0"))]
        raise TsqlError(195, "'%s' is not a recognized built-in function name." % t.text)

    # geography::Point(...)/STPointFromText(...) -> geography_point(...)/...; <geo>.STDistance(<geo>) ->
    # geography_stdistance(<geo>, <geo>); <geography column>.Lat/.Long -> geography_lat/_long(<column>)
    def geography(self, toks):
        out = []
        i = 0
        n = len(toks)
        while i < n:
            t = toks[i]
            if t.up == "GEOGRAPHY" and i + 3 < n and is_op(toks[i + 1], ":") and is_op(toks[i + 2], ":") and toks[i + 3].kind == "id":
                out.append(Tok("id", "geography_" + toks[i + 3].text.lower()))
                i += 4
                continue
            m = toks[i + 1].up if is_op(t, ".") and i + 1 < n and out else None
            call = i + 2 < n and is_op(toks[i + 2], "(")
            if m == "STDISTANCE" and call or m in ("LAT", "LONG") and not call and out[-1].kind in ("id", "qid") and \
                    (self.session.schema.decl(bare_name(out[-1]), self.tables) or "").lower() == "geography":
                s = len(out) - 1
                if is_op(out[s], ")"):
                    depth = 0
                    while True:
                        depth += 1 if is_op(out[s], ")") else -1 if is_op(out[s], "(") else 0
                        if depth == 0:
                            break
                        s -= 1
                    s -= 1
                while s >= 2 and is_op(out[s - 1], ".") and out[s - 2].kind in ("id", "qid"):
                    s -= 2
                operand = out[s:]
                del out[s:]
                if m == "STDISTANCE":
                    close = match_paren(toks, i + 2)
                    out += [Tok("id", "geography_stdistance"), Tok("op", "(")] + operand + [Tok("op", ",")] + \
                        self.geography(toks[i + 3:close]) + [Tok("op", ")")]
                    i = close + 1
                else:
                    out += [Tok("id", "geography_" + m.lower()), Tok("op", "(")] + operand + [Tok("op", ")")]
                    i += 2
                continue
            out.append(t)
            i += 1
        return out

    # function calls
    def functions(self, toks):
        out = []
        i = 0
        n = len(toks)
        while i < n:
            t = toks[i]
            u = t.up
            nxt = toks[i + 1] if i + 1 < n else None
            if u and is_op(nxt, "("):
                prev = out[-1] if out else None
                if is_op(prev, "."):
                    out.append(t)
                    i += 1
                    continue
                close = match_paren(toks, i + 1)
                inner = toks[i + 2:close]
                if u == "ISNULL":
                    out.append(Tok("id", "ifnull"))
                    i += 1
                    continue
                if u == "STRING_AGG":
                    out.append(Tok("id", "group_concat"))
                    i += 1
                    continue
                if u in ("LEFT", "RIGHT"):
                    out.append(Tok("id", "t_" + u.lower()))
                    i += 1
                    continue
                if u == "FORMAT":
                    out.append(Tok("id", "t_format"))
                    i += 1
                    continue
                if u == "SCOPE_IDENTITY" or u == "IDENT_CURRENT":
                    out.extend([Tok("id", "last_insert_rowid"), Tok("op", "("), Tok("op", ")")])
                    i = close + 1
                    continue
                if u in ("DATEADD", "DATEDIFF", "DATEPART", "DATENAME") and inner and inner[0].kind in ("id", "str"):
                    name = "datepart" if u == "DATENAME" else u.lower()
                    rest = self.functions(inner[1:])
                    out.extend([Tok("id", name), Tok("op", "("), Tok("str", inner[0].text)] + rest + [Tok("op", ")")])
                    i = close + 1
                    continue
                if u == "CONVERT":
                    parts = split_commas(inner)
                    decl = decl_text(parts[0])
                    rest = []
                    for p in parts[1:]:
                        rest += [Tok("op", ",")] + self.functions(p)
                    out.extend([Tok("id", "convert"), Tok("op", "("), Tok("str", decl)] + rest + [Tok("op", ")")])
                    i = close + 1
                    continue
                if u == "CAST":
                    depth = 0
                    as_at = None
                    for k, it in enumerate(inner):
                        if is_op(it, "("):
                            depth += 1
                        elif is_op(it, ")"):
                            depth -= 1
                        elif depth == 0 and is_kw(it, "AS"):
                            as_at = k
                    if as_at is None:
                        raise TsqlError(102, "Incorrect syntax near 'CAST'.")
                    expr = self.functions(inner[:as_at])
                    decl = decl_text(inner[as_at + 1:])
                    out.extend([Tok("id", "t_cast"), Tok("op", "(")] + expr +
                               [Tok("op", ","), Tok("str", decl), Tok("op", ")")])
                    i = close + 1
                    continue
            out.append(t)
            i += 1
        return out

    # a text literal compared with a datetime is read as a datetime, as SQL Server converts it ('2024-3-5 9:7:0' too)
    def dates(self, toks):
        for i, t in enumerate(toks):
            if t.kind != "str":
                continue
            other = None
            if i >= 2 and is_op(toks[i - 1], *COMPARISONS):
                s = operand_start(toks, i - 2)
                other = toks[s:i - 1] if s is not None else None
            if not other and i + 2 < len(toks) and is_op(toks[i + 1], *COMPARISONS):
                e = operand_end(toks, i + 2)
                other = toks[i + 2:e] if e is not None else None
            if other and self.is_datetime(other):
                try:
                    toks[i] = Tok("str", fmt_dt(parse_dt(t.text)))
                except ValueError:
                    pass
        return toks

    def is_datetime(self, toks):
        if all(x.kind in ("id", "qid") or is_op(x, ".") for x in toks):
            return sql_kind(self.session.schema.decl(bare_name(toks[-1]), self.tables)) == ("datetime",)
        if is_op(toks[0], "(") and match_paren(toks, 0) == len(toks) - 1:
            return self.is_datetime(toks[1:-1])
        if toks[0].kind == "id" and len(toks) > 2 and is_op(toks[1], "("):
            name = toks[0].text.lower()
            if name in ("getdate", "dateadd"):
                return True
            if name in ("ifnull", "coalesce"):
                return any(a and self.is_datetime(a) for a in split_commas(toks[2:-1]))
        return False

    # TOP n -> LIMIT n
    def tops(self, toks):
        i = 0
        while i < len(toks):
            t = toks[i]
            if is_kw(t, "SELECT"):
                j = i + 1
                if j < len(toks) and is_kw(toks[j], "DISTINCT", "ALL"):
                    j += 1
                if j < len(toks) and is_kw(toks[j], "TOP"):
                    k = j + 1
                    if is_op(toks[k], "("):
                        close = match_paren(toks, k)
                        limit = toks[k + 1:close]
                        after = close + 1
                    else:
                        limit = [toks[k]]
                        after = k + 1
                    if after < len(toks) and is_kw(toks[after], "PERCENT"):
                        raise TsqlError(102, "TOP ... PERCENT is not supported by the stand-in.")
                    end, union = scope_end(toks, i)
                    tail = [Tok("id", "LIMIT")] + limit
                    body = toks[:j] + toks[after:end]
                    if union:
                        body = toks[:i] + [Tok("id", "SELECT"), Tok("op", "*"), Tok("id", "FROM"), Tok("op", "(")] + \
                            toks[i:j] + toks[after:end] + tail + [Tok("op", ")")]
                        toks = body + toks[end:]
                    else:
                        toks = body + tail + toks[end:]
                    continue
            i += 1
        return toks

    # string + -> ||
    def concat(self, toks):
        toks = list(toks)
        i = 0
        while i < len(toks):
            if is_op(toks[i], "("):
                close = match_paren(toks, i)
                toks[i + 1:close] = self.concat(toks[i + 1:close])
                i = match_paren(toks, i) + 1
            else:
                i += 1
        for i, t in enumerate(toks):
            if is_op(t, "+") and i > 0:
                ls = operand_start(toks, i - 1)
                if ls is None:
                    continue
                re_ = operand_end(toks, i + 1)
                if re_ is None:
                    continue
                if (ls > 0 and is_op(toks[ls - 1], "||")) or self.is_text(toks[ls:i]) or self.is_text(toks[i + 1:re_]):
                    toks[i] = Tok("op", "||")
        return toks

    def is_text(self, toks):
        if not toks:
            return False
        t = toks[0]
        if len(toks) == 1:
            if t.kind == "str":
                return True
            if t.kind == "raw" and t.text.startswith(":"):
                return isinstance(self.params.get(t.text[1:]), str)
            if t.kind in ("id", "qid"):
                return is_text_decl(self.session.schema.decl(bare_name(t), self.tables))
            return False
        if all(x.kind in ("id", "qid") or is_op(x, ".") for x in toks):
            return is_text_decl(self.session.schema.decl(bare_name(toks[-1]), self.tables))
        if is_op(t, "("):
            depth = 0
            for x in toks:
                if is_op(x, "("):
                    depth += 1
                elif is_op(x, ")"):
                    depth -= 1
                elif depth == 1 and (x.kind == "str" or is_op(x, "||")):
                    return True
            return False
        if is_kw(t, "CASE"):
            for k, x in enumerate(toks[:-1]):
                if is_kw(x, "THEN", "ELSE") and self.is_text(toks[k + 1:k + 2]):
                    return True
            return False
        if t.kind == "id" and len(toks) > 2 and is_op(toks[1], "("):
            name = t.text.lower()
            if name in TEXT_FUNCS:
                return True
            if name in ("t_cast", "convert"):
                decls = [x.text for x in toks if x.kind == "str"]
                decl = decls[-1] if name == "t_cast" else decls[0] if decls else ""
                return is_text_decl(decl)
            if name in ("ifnull", "coalesce", "iif", "max", "min", "nullif"):
                args = split_commas(toks[2:-1])
                return any(self.is_text(a) for a in args)
        return False


def operand_start(toks, j):
    """Start index of the operand ending at j (for the left side of '+')."""
    t = toks[j]
    if is_op(t, ")"):
        depth = 0
        for k in range(j, -1, -1):
            if is_op(toks[k], ")"):
                depth += 1
            elif is_op(toks[k], "("):
                depth -= 1
                if depth == 0:
                    if k > 0 and toks[k - 1].kind == "id" and not is_kw(toks[k - 1], *SQL_WORDS):
                        return k - 1
                    return k
        return None
    if is_kw(t, "END"):
        depth = 0
        for k in range(j, -1, -1):
            if is_kw(toks[k], "END"):
                depth += 1
            elif is_kw(toks[k], "CASE"):
                depth -= 1
                if depth == 0:
                    return k
        return None
    if t.kind in ("str", "num", "raw", "bin"):
        return j
    if t.kind in ("id", "qid") and not is_kw(t, *SQL_WORDS):
        k = j
        while k >= 2 and is_op(toks[k - 1], ".") and toks[k - 2].kind in ("id", "qid"):
            k -= 2
        return k
    return None


def operand_end(toks, i):
    """Index past the operand starting at i (for the right side of '+')."""
    if i >= len(toks):
        return None
    t = toks[i]
    if is_op(t, "("):
        return match_paren(toks, i) + 1
    if is_kw(t, "CASE"):
        depth = 0
        for k in range(i, len(toks)):
            if is_kw(toks[k], "CASE"):
                depth += 1
            elif is_kw(toks[k], "END"):
                depth -= 1
                if depth == 0:
                    return k + 1
        return None
    if t.kind in ("str", "num", "raw", "bin"):
        return i + 1
    if t.kind in ("id", "qid") and not is_kw(t, *SQL_WORDS):
        if i + 1 < len(toks) and is_op(toks[i + 1], "("):
            return match_paren(toks, i + 1) + 1
        k = i
        while k + 2 < len(toks) and is_op(toks[k + 1], ".") and toks[k + 2].kind in ("id", "qid"):
            k += 2
        return k + 1
    return None


COMPARISONS = ("=", "<>", "!=", "<", ">", "<=", ">=")

SQL_WORDS = ("SELECT", "FROM", "WHERE", "AND", "OR", "NOT", "ON", "AS", "THEN", "ELSE", "WHEN", "CASE", "END",
             "IN", "IS", "NULL", "LIKE", "BETWEEN", "SET", "VALUES", "BY", "ORDER", "GROUP", "HAVING", "EXISTS",
             "UNION", "ALL", "DISTINCT", "JOIN", "INNER", "LEFT", "RIGHT", "OUTER", "CROSS", "INTO", "RETURN",
             "DESC", "ASC", "LIMIT")


def scope_end(toks, i):
    """End of the SELECT starting at i: its closing ')' or the end; also whether a UNION follows."""
    depth = 0
    for k in range(i + 1, len(toks)):
        t = toks[k]
        if is_op(t, "("):
            depth += 1
        elif is_op(t, ")"):
            if depth == 0:
                return k, False
            depth -= 1
        elif depth == 0 and is_kw(t, "UNION", "EXCEPT", "INTERSECT"):
            return k, True
        elif depth == 0 and is_op(t, ";"):
            return k, False
    return len(toks), False


def tables_of(toks):
    names = []
    for i, t in enumerate(toks[:-1]):
        if is_kw(t, "FROM", "JOIN", "UPDATE", "INTO"):
            j = i + 1
            while j < len(toks) and is_op(toks[j], "("):
                j += 1
            if j < len(toks) and toks[j].kind in ("id", "qid") and not is_kw(toks[j], "SELECT"):
                try:
                    name, _ = qualified_name(toks, j)
                except TsqlError:
                    continue
                names.append(name.lower())
    return names


def select_items(toks):
    """The items of the outermost SELECT list, or []."""
    if not toks or not is_kw(toks[0], "SELECT"):
        return []
    depth = 0
    end = len(toks)
    for k in range(1, len(toks)):
        t = toks[k]
        if is_op(t, "("):
            depth += 1
        elif is_op(t, ")"):
            depth -= 1
        elif depth == 0 and is_kw(t, "FROM", "WHERE", "UNION", "ORDER", "GROUP", "LIMIT", "INTO", "EXCEPT"):
            end = k
            break
    items = toks[1:end]
    if items and is_kw(items[0], "DISTINCT", "ALL"):
        items = items[1:]
    return [item for item in split_commas(items) if item]


def has_alias(item):
    return len(item) >= 2 and item[-1].kind in ("id", "qid", "str") and not is_op(item[-2], ".") and \
        not is_kw(item[-2], "COLLATE") and not is_kw(item[-1], "END") and \
        (is_kw(item[-2], "AS") or item[-2].kind != "op" or is_op(item[-2], ")"))


def select_item_decls(toks):
    """Declared types of the CAST/CONVERT items of the outermost SELECT list, by position ({} when it has *)."""
    items = select_items(toks)
    decls = {}
    for n, item in enumerate(items):
        if any(is_op(t, "*") for t in item if t.kind == "op") and all(
                x.kind in ("id", "qid") or is_op(x, ".", "*") for x in item):
            return {}
        if has_alias(item):
            item = item[:-2] if is_kw(item[-2], "AS") else item[:-1]
        if len(item) > 3 and is_kw(item[0], "T_CAST", "CONVERT") and is_op(item[1], "(") and \
                match_paren(item, 1) == len(item) - 1:
            strs = [t.text for t in item if t.kind == "str"]
            if strs:
                decls[n] = strs[-1] if is_kw(item[0], "T_CAST") else strs[0]
    return decls


def select_written_names(toks):
    """Column names as the outermost SELECT list writes them (bare columns only; SQLite answers the declared case)."""
    items = select_items(toks)
    if any(is_op(t, "*") for item in items for t in item):
        return []
    return [bare_name(item[-1]) if all(x.kind in ("id", "qid") or is_op(x, ".") for x in item) else None
            for item in items]


def select_item_columns(toks):
    """Column names of the aliased plain column items (t.col AS x) of the outermost SELECT list, by position."""
    cols = {}
    for n, item in enumerate(select_items(toks)):
        if has_alias(item):
            item = item[:-2] if is_kw(item[-2], "AS") else item[:-1]
            if item and item[-1].kind in ("id", "qid") and all(x.kind in ("id", "qid") or is_op(x, ".") for x in item):
                cols[n] = bare_name(item[-1])
    return cols


def select_expr_names(toks):
    """SQL texts of the unaliased expression items of the outermost SELECT list."""
    names = set()
    for item in select_items(toks):
        if all(x.kind in ("id", "qid") or is_op(x, ".", "*") for x in item):
            continue
        if has_alias(item):
            continue
        names.add(join_sql(item))
    return names


# ---------------------------------------------------------------- sessions

class Result(object):
    def __init__(self, columns, rows):
        self.columns = columns      # list of (name, kind)
        self.rows = rows            # list of lists of Python values


class Session(object):
    """One client connection: a SQLite connection and the T-SQL state around it."""

    def __init__(self, path, schema, spid=51):
        self.conn = sqlite3.connect(path, timeout=60, isolation_level=None, check_same_thread=False)
        self.conn.execute("PRAGMA busy_timeout = 60000")
        register_functions(self.conn)
        self.schema = schema
        self.spid = spid
        self.nocount = False
        self.rowcount = 0
        self.trancount = 0
        self.proc_cache = {}
        self.depth = 0

    def close(self):
        try:
            self.reset()
            self.conn.close()
        except sqlite3.Error:
            pass

    def reset(self):
        if self.conn.in_transaction:
            self.conn.execute("ROLLBACK")
        self.trancount = 0
        self.nocount = False

    def abort(self):
        if self.conn.in_transaction:
            try:
                self.conn.execute("ROLLBACK")
            except sqlite3.Error:
                pass
        self.trancount = 0

    # entry points; out gets .result(Result), .done(count or None, cmd)
    def run_batch(self, sql, out, scope=None):
        nodes, _ = parse_block(tokenize(sql))
        try:
            self.run_nodes(nodes, scope if scope is not None else {}, out)
        except (ReturnSignal, LoopSignal):
            pass

    def run_nodes(self, nodes, scope, out):
        for node in nodes:
            self.run_node(node, scope, out)

    def run_node(self, node, scope, out):
        kind = node[0]
        if kind == "sql":
            self.exec_sql(node[1], scope, out)
        elif kind == "block":
            self.run_nodes(node[1], scope, out)
        elif kind == "declare":
            self.declare(node[1], scope)
        elif kind == "set":
            self.set_var(node[1], scope)
        elif kind == "setopt":
            if node[1] and is_kw(node[1][0], "NOCOUNT"):
                self.nocount = is_kw(node[1][-1], "ON")
        elif kind == "if":
            if self.truth(node[1], scope):
                self.run_node(node[2], scope, out)
            elif node[3] is not None:
                self.run_node(node[3], scope, out)
        elif kind == "while":
            count = 0
            while self.truth(node[1], scope):
                count += 1
                if count > 1000000:
                    raise TsqlError(50000, "WHILE loop ran too long.")
                try:
                    self.run_node(node[2], scope, out)
                except LoopSignal as sig:
                    if sig.kind == "BREAK":
                        break
        elif kind == "loop":
            raise LoopSignal(node[1])
        elif kind == "return":
            raise ReturnSignal(self.eval(node[1], scope) if node[1] else 0)
        elif kind == "tran":
            self.tran(node[1])
        elif kind == "exec":
            self.exec_proc(node[1], scope, out)
        elif kind == "raise":
            self.raise_error(node[1], scope)
        elif kind == "create_proc":
            self.create_proc(node[1])
        elif kind == "create_view":
            self.create_view(node[1])
        elif kind == "create_function":
            self.create_function(node[1])
        else:
            raise TsqlError(50000, "%s is not supported by the SQL Server stand-in." % kind.replace("_", " ").upper())

    def tran(self, what):
        if what == "BEGIN":
            if not self.conn.in_transaction:
                self.conn.execute("BEGIN")
            self.trancount += 1
        elif what == "COMMIT":
            if self.trancount == 0:
                raise TsqlError(3902, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.")
            self.trancount -= 1
            if self.trancount == 0 and self.conn.in_transaction:
                self.conn.execute("COMMIT")
        else:
            if self.conn.in_transaction:
                self.conn.execute("ROLLBACK")
            self.trancount = 0

    def raise_error(self, toks, scope):
        args = split_commas(toks[1:])
        if is_kw(toks[0], "RAISERROR") and args and args[0] and is_op(args[0][0], "("):
            args = split_commas(toks[2:match_paren(toks, 1)])
        values = [self.eval(a, scope) for a in args if a]
        if is_kw(toks[0], "RAISERROR") and len(values) >= 2 and int(values[1]) < 11:
            return  # severity below 11 is a message, not an error
        if is_kw(toks[0], "THROW") and len(values) >= 2:
            raise TsqlError(int(values[0]), to_text(values[1]))
        raise TsqlError(50000, to_text(values[0]) if values else "Error raised.")

    # variables
    def declare(self, toks, scope):
        for item in split_commas(toks):
            if not item or item[0].kind != "var":
                raise TsqlError(102, "Incorrect syntax near 'DECLARE'.")
            k = 1
            if k < len(item) and is_kw(item[k], "AS"):
                k += 1
            eq = next((x for x in range(k, len(item)) if is_op(item[x], "=")), len(item))
            decl = decl_text(item[k:eq])
            if is_kw(item[k] if k < len(item) else None, "TABLE", "CURSOR"):
                raise TsqlError(50000, "Table variables and cursors are not supported by the SQL Server stand-in.")
            name = item[0].text[1:].lower()
            scope[name] = [decl, None]
            if eq < len(item):
                scope[name][1] = coerce_to_decl(decl, self.eval(item[eq + 1:], scope))

    def set_var(self, toks, scope):
        name = toks[0].text[1:].lower()
        if name not in scope:
            raise TsqlError(137, 'Must declare the scalar variable "%s".' % toks[0].text)
        if len(toks) < 3 or not is_op(toks[1], "=", "+=", "-=", "*=", "/="):
            raise TsqlError(102, "Incorrect syntax near '%s'." % toks[0].text)
        op = toks[1].text
        expr = toks[2:]
        if op != "=":
            expr = [toks[0], Tok("op", op[0]), Tok("op", "(")] + expr + [Tok("op", ")")]
        scope[name][1] = coerce_to_decl(scope[name][0], self.eval(expr, scope))

    def eval(self, toks, scope):
        cur = self.query([Tok("id", "SELECT")] + list(toks), scope)
        row = cur.fetchone()
        return row[0] if row else None

    def truth(self, toks, scope):
        t = [Tok("id", "CASE"), Tok("id", "WHEN")] + list(toks) + \
            [Tok("id", "THEN"), Tok("num", "1"), Tok("id", "ELSE"), Tok("num", "0"), Tok("id", "END")]
        return self.eval(t, scope) == 1

    def query(self, toks, scope):
        rw = Rewriter(self, scope)
        out = rw.rewrite(toks)
        return self.execute(join_sql(out), rw.params)

    def execute(self, sql, params=()):
        try:
            return self.conn.execute(sql, params)
        except sqlite3.IntegrityError as e:
            msg = str(e)
            if "UNIQUE" in msg or "PRIMARY" in msg:
                raise TsqlError(2627, "Violation of PRIMARY KEY or UNIQUE constraint: %s." % msg)
            if "NOT NULL" in msg:
                raise TsqlError(515, "Cannot insert the value NULL into column '%s'." % msg.split(".")[-1])
            raise TsqlError(547, msg)
        except sqlite3.Error as e:
            msg = str(e)
            if "user-defined function raised exception" in msg:
                raise TsqlError(241, getattr(UDF_ERROR, "message", msg))
            m = re.match(r"no such table: (?:\w+\.)?(.+)", msg)
            if m:
                raise TsqlError(208, "Invalid object name '%s'." % m.group(1))
            m = re.match(r"(?:table|view|index) \"?([^\" ]+)\"? already exists", msg)
            if m:
                raise TsqlError(2714, "There is already an object named '%s' in the database." % m.group(1))
            m = re.match(r"no such column: (.+)", msg)
            if m:
                raise TsqlError(207, "Invalid column name '%s'." % m.group(1))
            if msg.startswith("incomplete input"):
                raise TsqlError(102, "Incorrect syntax near the end of the statement. (SQLite: %s)" % sql[:2000])
            m = re.match(r'near "(.*)": syntax error', msg)
            if m:
                raise TsqlError(102, "Incorrect syntax near '%s'. (SQLite: %s)" % (m.group(1), sql[:2000]))
            raise TsqlError(50000, "%s (SQLite: %s)" % (msg, sql[:2000]))

    # statements
    def exec_sql(self, toks, scope, out):
        first = toks[0].up
        if is_op(toks[0], "(") and match_paren(toks, 0) == len(toks) - 1:
            return self.exec_sql(toks[1:-1], scope, out)
        if first == "SELECT" and self.is_assign(toks):
            return self.select_assign(toks, scope)
        if first == "CREATE" and len(toks) > 1 and is_kw(toks[1], "TABLE"):
            self.execute(create_table_sql(toks))
            self.schema.bump()
            return out.done(None, 0)
        if first in ("CREATE", "DROP", "ALTER"):
            if first == "DROP" and is_kw(toks[1], "PROC", "PROCEDURE"):
                return self.drop_proc(toks)
            if first == "ALTER" and is_kw(toks[1], "TABLE"):
                toks = alter_table_tokens(toks)
            if first == "CREATE" and any(is_kw(t, "INDEX") for t in toks[:4]):
                on = next(x for x, t in enumerate(toks) if is_kw(t, "ON"))
                op = next(x for x in range(on, len(toks)) if is_op(toks[x], "("))
                toks = toks[:match_paren(toks, op) + 1]
            toks = [t for t in toks if not is_kw(t, "CLUSTERED", "NONCLUSTERED")]
            self.exec_plain(toks, scope)
            self.schema.bump()
            return out.done(None, 0)
        if first == "TRUNCATE":
            toks = [Tok("id", "DELETE"), Tok("id", "FROM")] + toks[2:]
            first = "DELETE"
        if first == "DELETE":
            toks = delete_from_tokens(toks)
        if first == "UPDATE":
            toks = update_top_tokens(toks)
        rw = Rewriter(self, scope)
        sqltoks = rw.rewrite(toks)
        sql = join_sql(sqltoks)
        cur = self.execute(sql, rw.params)
        if cur.description:
            rows = cur.fetchall()
            self.rowcount = len(rows)
            out.result(self.type_result(cur.description, rows, rw.tables, select_expr_names(sqltoks),
                                        select_item_decls(sqltoks), select_item_columns(sqltoks), select_written_names(sqltoks)))
            out.done(None if self.nocount else len(rows), 0xC1)
        else:
            self.rowcount = max(cur.rowcount, 0)
            cmd = {"INSERT": 0xC3, "DELETE": 0xC4, "UPDATE": 0xC5}.get(first, 0)
            out.done(None if self.nocount or not cmd else self.rowcount, cmd)

    def exec_plain(self, toks, scope):
        rw = Rewriter(self, scope)
        self.execute(join_sql(rw.rewrite(toks)), rw.params)

    def is_assign(self, toks):
        k = 1
        if k < len(toks) and is_kw(toks[k], "DISTINCT", "ALL"):
            k += 1
        if k < len(toks) and is_kw(toks[k], "TOP"):
            k += 2 if not is_op(toks[k + 1], "(") else match_paren(toks, k + 1) - k + 1
        return k + 1 < len(toks) and toks[k].kind == "var" and is_op(toks[k + 1], "=", "+=")

    def select_assign(self, toks, scope):
        depth = 0
        end = len(toks)
        for k in range(1, len(toks)):
            if is_op(toks[k], "("):
                depth += 1
            elif is_op(toks[k], ")"):
                depth -= 1
            elif depth == 0 and is_kw(toks[k], "FROM", "WHERE", "ORDER", "GROUP", "UNION"):
                end = k
                break
        head = [toks[0]]
        k = 1
        while not (toks[k].kind == "var"):
            head.append(toks[k])
            k += 1
        targets, exprs = [], []
        for item in split_commas(toks[k:end]):
            name = item[0].text[1:].lower()
            if name not in scope:
                raise TsqlError(137, 'Must declare the scalar variable "%s".' % item[0].text)
            expr = item[2:]
            if item[1].text == "+=":
                expr = [item[0], Tok("op", "+"), Tok("op", "(")] + expr + [Tok("op", ")")]
            targets.append(name)
            exprs.append(expr)
        sel = list(head)
        for n_, e in enumerate(exprs):
            if n_:
                sel.append(Tok("op", ","))
            sel.extend(e)
        rows = self.query(sel + toks[end:], scope).fetchall()
        self.rowcount = len(rows)
        if rows:
            for name, v in zip(targets, rows[-1]):
                scope[name][1] = coerce_to_decl(scope[name][0], v)

    def type_result(self, description, rows, tables, expr_names, item_decls, item_cols={}, written=()):
        columns = []
        data = [list(r) for r in rows]
        for ci, d in enumerate(description):
            name = d[0]
            vals = [r[ci] for r in rows]
            kind = None
            decl = item_decls.get(ci) or (self.schema.decl(item_cols.get(ci, name), tables) if name not in expr_names else None)
            if decl:
                kind = sql_kind(decl)
                try:
                    conv = [convert_value(kind, v) for v in vals]
                except (ValueError, TypeError, decimal.InvalidOperation):
                    kind = None
            if kind is None:
                kind = infer_kind(vals)
                try:
                    conv = [convert_value(kind, v) for v in vals]
                except (ValueError, TypeError, decimal.InvalidOperation):
                    kind = ("nvarchar",)
                    conv = [to_text(v) for v in vals]
            for r, v in zip(data, conv):
                r[ci] = v
            if ci < len(written) and written[ci] and written[ci].lower() == name.lower():
                name = written[ci]
            columns.append(("" if name in expr_names else name, kind))
        return Result(columns, data)

    # procedures and views
    def create_proc(self, toks):
        k = 1
        replace = is_kw(toks[0], "ALTER")
        if is_kw(toks[k], "OR"):
            replace = True
            k += 2
        name, _ = qualified_name(toks, k + 1)
        self.ensure_proc_table()
        exists = self.conn.execute("SELECT 1 FROM %s WHERE name = ?" % PROC_TABLE, (name,)).fetchone()
        if exists and not replace:
            raise TsqlError(2714, "There is already an object named '%s' in the database." % name)
        parse_proc(toks)
        source = " ".join(t.text if t.kind == "bin" else tok_sql(t) for t in toks)
        self.execute("INSERT OR REPLACE INTO %s (name, source) VALUES (?, ?)" % PROC_TABLE, (name, source))

    def drop_proc(self, toks):
        k = 2
        if is_kw(toks[k], "IF"):
            k += 2
        name, _ = qualified_name(toks, k)
        self.ensure_proc_table()
        if self.conn.execute("DELETE FROM %s WHERE name = ?" % PROC_TABLE, (name,)).rowcount == 0 and k == 2:
            raise TsqlError(3701, "Cannot drop the procedure '%s', because it does not exist." % name)

    def ensure_proc_table(self):
        self.conn.execute("CREATE TABLE IF NOT EXISTS %s (name TEXT PRIMARY KEY COLLATE NOCASE, source TEXT)"
                          % PROC_TABLE)

    def create_function(self, toks):
        """CREATE FUNCTION name (@p type, ...) RETURNS TABLE AS RETURN (SELECT ...): inline table-valued only."""
        k = 1
        if is_kw(toks[k], "OR"):
            k += 2
        name, i = qualified_name(toks, k + 1)
        r = next((x for x in range(i, len(toks) - 3) if is_kw(toks[x], "RETURNS")), None)
        if r is None or not (is_kw(toks[r + 1], "TABLE") and is_kw(toks[r + 2], "AS") and is_kw(toks[r + 3], "RETURN")):
            raise TsqlError(50000, "Only inline table-valued functions are supported by the SQL Server stand-in.")
        params = [item[0].text[1:].lower() for item in split_commas(toks[i + 1:r - 1]) if item] if is_op(toks[i], "(") else []
        body = toks[r + 4:]
        if body and is_op(body[0], "(") and match_paren(body, 0) == len(body) - 1:
            body = body[1:-1]
        self.conn.execute("CREATE TABLE IF NOT EXISTS %s (name TEXT PRIMARY KEY COLLATE NOCASE, params TEXT, source TEXT)"
                          % FUNC_TABLE)
        self.execute("INSERT OR REPLACE INTO %s (name, params, source) VALUES (?, ?, ?)" % FUNC_TABLE,
                     (name, " ".join(params), " ".join(t.text if t.kind == "bin" else tok_sql(t) for t in body)))

    def table_functions(self):
        """The inline table-valued functions kept in the database: name -> ([params], SELECT source)."""
        try:
            rows = self.conn.execute("SELECT name, params, source FROM %s" % FUNC_TABLE).fetchall()
        except sqlite3.Error:
            return {}
        return dict((n.lower(), (p.split(), src)) for n, p, src in rows)

    def create_view(self, toks):
        k = 1
        replace = is_kw(toks[0], "ALTER")
        if is_kw(toks[k], "OR"):
            replace = True
            k += 2
        name, j = qualified_name(toks, k + 1)
        cols = ""
        if is_op(toks[j], "("):
            close = match_paren(toks, j)
            cols = "(" + ", ".join(quote_ident(bare_name(t)) for t in toks[j + 1:close] if not is_op(t, ",")) + ")"
            j = close + 1
        while not is_kw(toks[j], "AS"):
            j += 1
        rw = Rewriter(self, {})
        body_toks = rw.rewrite(toks[j + 1:])
        if replace:
            self.execute("DROP VIEW IF EXISTS %s" % quote_ident(name))
        self.execute("CREATE VIEW %s%s AS %s" % (quote_ident(name), cols, join_sql(body_toks)))
        self.conn.execute("CREATE TABLE IF NOT EXISTS %s (view TEXT, col TEXT, decl TEXT)" % VIEW_TYPES)
        self.conn.execute("DELETE FROM %s WHERE view = ?" % VIEW_TYPES, (name,))
        items = select_items(body_toks)
        for n, decl in select_item_decls(body_toks).items():
            if has_alias(items[n]):
                self.conn.execute("INSERT INTO %s VALUES (?, ?, ?)" % VIEW_TYPES, (name, bare_name(items[n][-1]), decl))
        self.schema.bump()

    def sp_help(self, objname, out):
        """The system procedure sp_help of a table or view: its name, then its columns."""
        name = objname.split(".")[-1].strip("[]")
        row = self.conn.execute("SELECT name, type FROM sqlite_master WHERE type IN ('table','view') AND name = ? COLLATE NOCASE",
                                (name,)).fetchone()
        if not row:
            raise TsqlError(15009, "The object '%s' does not exist in database." % objname)
        out.result(Result([("Name", ("nvarchar",)), ("Owner", ("nvarchar",)), ("Type", ("nvarchar",))],
                          [[row[0], "dbo", "user table" if row[1] == "table" else "view"]]))
        out.done(None if self.nocount else 1, 0xC1)
        cols = []
        for c in self.conn.execute("PRAGMA table_info(%s)" % quote_ident(row[0])).fetchall():
            tname, length, prec, scale = sp_help_column(c[2])
            cols.append([c[1], tname, "no", length, prec, scale, "no" if c[3] else "yes"])
        out.result(Result([("Column_name", ("nvarchar",)), ("Type", ("nvarchar",)), ("Computed", ("nvarchar",)),
                           ("Length", ("int",)), ("Prec", ("int",)), ("Scale", ("int",)), ("Nullable", ("nvarchar",))], cols))
        out.done(None if self.nocount else len(cols), 0xC1)
        return 0, {}, []

    def sp_pkeys(self, table, out):
        """The system procedure sp_pkeys: the primary key columns of a table, in key order."""
        info = self.conn.execute("PRAGMA table_info(%s)" % quote_ident(table)).fetchall()
        rows = [["CRM", "dbo", table, r[1], r[5], "PK_" + table] for r in sorted(info, key=lambda r: r[5]) if r[5]]
        out.result(Result([("TABLE_QUALIFIER", ("nvarchar",)), ("TABLE_OWNER", ("nvarchar",)), ("TABLE_NAME", ("nvarchar",)),
                           ("COLUMN_NAME", ("nvarchar",)), ("KEY_SEQ", ("int",)), ("PK_NAME", ("nvarchar",))], rows))
        out.done(None if self.nocount else len(rows), 0xC1)
        return 0, {}, []

    def load_proc(self, name):
        self.ensure_proc_table()
        row = self.conn.execute("SELECT name, source FROM %s WHERE name = ?" % PROC_TABLE, (name,)).fetchone()
        if not row:
            raise TsqlError(2812, "Could not find stored procedure '%s'." % name)
        proc = self.proc_cache.get(row[1])
        if proc is None:
            proc = parse_proc(tokenize(row[1]))
            self.proc_cache[row[1]] = proc
        return proc

    def exec_proc(self, toks, scope, out):
        ret_var = None
        if len(toks) > 2 and toks[0].kind == "var" and is_op(toks[1], "="):
            ret_var = toks[0].text[1:].lower()
            toks = toks[2:]
        if toks and is_op(toks[0], "("):
            sql = self.eval(toks[1:match_paren(toks, 0)], scope)
            self.run_batch(to_text(sql) or "", out)
            return
        name, i = qualified_name(toks, 0)
        args = []
        for item in split_commas(toks[i:]):
            if not item:
                continue
            pname = None
            if len(item) > 2 and item[0].kind == "var" and is_op(item[1], "="):
                pname = item[0].text[1:].lower()
                item = item[2:]
            output = None
            if item and is_kw(item[-1], "OUTPUT", "OUT"):
                item = item[:-1]
                output = item[0].text[1:].lower() if item and item[0].kind == "var" else None
            if len(item) == 1 and is_kw(item[0], "DEFAULT"):
                continue
            if len(item) == 1 and item[0].kind in ("id", "qid") and not is_kw(item[0], "NULL"):
                value = bare_name(item[0])
            else:
                value = self.eval(item, scope)
            args.append((pname, value, output))
        if name.lower() == "sp_executesql":
            return self.sp_executesql([(n, v) for n, v, _ in args], out)
        status, outputs, names = self.call_proc(name, args, out)
        pos = 0
        for pname, value, output in args:
            if pname is None:
                pname = names[pos] if pos < len(names) else None
                pos += 1
            if output and output in scope:
                scope[output][1] = coerce_to_decl(scope[output][0], outputs.get(pname))
        if ret_var and ret_var in scope:
            scope[ret_var][1] = status

    def sp_executesql(self, args, out, types=None):
        if not args:
            raise TsqlError(201, "Procedure or function 'sp_executesql' expects parameter '@statement'.")
        stmt = to_text(args[0][1]) or ""
        scope = {}
        decls = parse_param_decls(to_text(args[1][1]) if len(args) > 1 else "")
        for name, decl in decls:
            scope[name] = [decl, None]
        positional = [v for n, v in args[2:] if n is None]
        for idx, (name, decl) in enumerate(decls):
            if idx < len(positional):
                scope[name][1] = coerce_to_decl(decl, positional[idx])
        for n, v in args[2:]:
            if n is not None:
                key = n.lstrip("@").lower()
                decl = scope.get(key, [(types or {}).get(key), None])[0]
                scope[key] = [decl, coerce_to_decl(decl, v)]
        self.run_batch(stmt, out, scope)

    def call_proc(self, name, args, out):
        """Runs a kept procedure; args are (name or None, value, output var); returns (status, outputs)."""
        if name.lower() == "sp_help" and args:
            return self.sp_help(to_text(args[0][1]) or "", out)
        if name.lower() == "sp_pkeys" and args:
            return self.sp_pkeys(to_text(args[0][1]) or "", out)
        params, body = self.load_proc(name)
        scope = {}
        positional = [a for a in args if a[0] is None]
        named = dict((a[0].lstrip("@").lower(), a[1]) for a in args if a[0] is not None)
        for idx, (pname, decl, default) in enumerate(params):
            if pname in named:
                v = named.pop(pname)
            elif idx < len(positional):
                v = positional[idx][1]
            elif default is not None:
                v = self.eval(default, {})
            else:
                raise TsqlError(201, "Procedure or function '%s' expects parameter '@%s', which was not supplied."
                                % (name, pname))
            scope[pname] = [decl, coerce_to_decl(decl, v)]
        if named:
            raise TsqlError(8145, "@%s is not a parameter for procedure %s." % (sorted(named)[0], name))
        if len(positional) > len(params):
            raise TsqlError(8144, "Procedure or function %s has too many arguments specified." % name)
        self.depth += 1
        if self.depth > 32:
            self.depth -= 1
            raise TsqlError(217, "Maximum stored procedure nesting level exceeded (limit 32).")
        saved = self.nocount
        status = 0
        try:
            self.run_nodes(body, scope, out)
        except ReturnSignal as r:
            status = int(r.value or 0)
        finally:
            self.depth -= 1
            self.nocount = saved
        return status, dict((k, v[1]) for k, v in scope.items()), [p[0] for p in params]


SP_HELP_LENGTHS = {"int": 4, "bigint": 8, "smallint": 2, "tinyint": 1, "bit": 1, "datetime": 8, "float": 8, "real": 4,
                   "money": 8, "uniqueidentifier": 16, "date": 3}


def sp_help_column(decl):
    """(Type, Length, Prec, Scale) of a declared column as SQL Server's sp_help shows them."""
    m = re.match(r"\s*(\w+)\s*(?:\((\d+)\s*(?:,\s*(\d+))?\))?", decl or "")
    tname = (m.group(1) if m else "nvarchar").lower()
    size = int(m.group(2)) if m and m.group(2) else None
    if tname in ("decimal", "numeric"):
        p = size or 18
        return tname, 5 if p < 10 else 9 if p < 20 else 13 if p < 29 else 17, p, int(m.group(3) or 0)
    if tname in SP_HELP_LENGTHS:
        return tname, SP_HELP_LENGTHS[tname], None, None
    if size is None:
        return tname, -1, None, None
    return tname, size * 2 if tname in ("nvarchar", "nchar") else size, None, None


def parse_param_decls(text):
    decls = []
    for item in split_commas(tokenize(text or "")):
        if item and item[0].kind == "var":
            k = 1
            if k < len(item) and is_kw(item[k], "AS"):
                k += 1
            end = len(item)
            while end > k and is_kw(item[end - 1], "OUTPUT", "OUT", "READONLY"):
                end -= 1
            decls.append((item[0].text[1:].lower(), decl_text(item[k:end])))
    return decls


def parse_proc(toks):
    """CREATE PROCEDURE tokens -> ([(param, decl, default tokens)], body nodes)."""
    k = 1
    if is_kw(toks[k], "OR"):
        k += 2
    _, i = qualified_name(toks, k + 1)
    if i < len(toks) and is_op(toks[i], ";"):
        i += 2
    j = i
    depth = 0
    while j < len(toks):
        t = toks[j]
        if is_op(t, "("):
            depth += 1
        elif is_op(t, ")"):
            depth -= 1
        elif depth == 0 and is_kw(t, "AS") and not (toks[j - 1].kind == "var"):
            break
        j += 1
    if j >= len(toks):
        raise TsqlError(102, "Incorrect syntax: CREATE PROCEDURE needs AS.")
    head = toks[i:j]
    w = next((x for x, t in enumerate(head) if is_kw(t, "WITH")), None)
    if w is not None:
        head = head[:w]
    if head and is_op(head[0], "(") and match_paren(head, 0) == len(head) - 1:
        head = head[1:-1]
    params = []
    for item in split_commas(head):
        if not item:
            continue
        if item[0].kind != "var":
            raise TsqlError(102, "Incorrect syntax near '%s'." % item[0].text)
        k = 1
        if k < len(item) and is_kw(item[k], "AS"):
            k += 1
        end = len(item)
        while end > k and is_kw(item[end - 1], "OUTPUT", "OUT", "READONLY", "VARYING"):
            end -= 1
        eq = next((x for x in range(k, end) if is_op(item[x], "=")), end)
        params.append((item[0].text[1:].lower(), decl_text(item[k:eq]), item[eq + 1:end] if eq < end else None))
    body, _ = parse_block(toks[j + 1:])
    return params, body


def delete_from_tokens(toks):
    """DELETE t FROM t [JOIN ...] WHERE ... -> DELETE FROM t WHERE rowid IN (SELECT t.rowid FROM ...)."""
    if len(toks) < 3 or is_kw(toks[1], "FROM") or is_kw(toks[1], "TOP"):
        return toks
    target, i = qualified_name(toks, 1)
    if i >= len(toks) or not is_kw(toks[i], "FROM"):
        return [toks[0], Tok("id", "FROM")] + toks[1:]
    rest = toks[i + 1:]
    table = target
    for k, t in enumerate(rest):
        if t.kind in ("id", "qid") and k + 1 < len(rest):
            nxt = rest[k + 1]
            alias = rest[k + 2] if is_kw(nxt, "AS") and k + 2 < len(rest) else nxt
            if alias.kind in ("id", "qid") and bare_name(alias).lower() == target.lower() and \
                    not is_op(rest[k - 1] if k else None, "."):
                table = bare_name(t)
                break
    return [Tok("id", "DELETE"), Tok("id", "FROM"), Tok("qid", quote_ident(table)), Tok("id", "WHERE"),
            Tok("id", "rowid"), Tok("id", "IN"), Tok("op", "("), Tok("id", "SELECT"), Tok("qid", quote_ident(target)),
            Tok("op", "."), Tok("id", "rowid"), Tok("id", "FROM")] + rest + [Tok("op", ")")]


def update_top_tokens(toks):
    """UPDATE TOP (n) t SET ... [WHERE c] -> UPDATE t SET ... WHERE rowid IN (SELECT rowid FROM t [WHERE c] LIMIT n)."""
    if len(toks) < 4 or not is_kw(toks[1], "TOP") or not is_op(toks[2], "("):
        return toks
    close = match_paren(toks, 2)
    target, _ = qualified_name(toks, close + 1)
    depth, w = 0, len(toks)
    for k in range(close + 1, len(toks)):
        depth += is_op(toks[k], "(") - is_op(toks[k], ")")
        if depth == 0 and is_kw(toks[k], "WHERE"):
            w = k
            break
    return [toks[0]] + toks[close + 1:w] + [Tok("id", "WHERE"), Tok("id", "rowid"), Tok("id", "IN"), Tok("op", "("),
            Tok("id", "SELECT"), Tok("id", "rowid"), Tok("id", "FROM"), Tok("qid", quote_ident(target))] + \
        toks[w:] + [Tok("id", "LIMIT")] + toks[3:close] + [Tok("op", ")")]


TEXT_TYPES = ("char", "text", "uniqueidentifier", "sysname", "xml")


def create_table_sql(toks):
    """CREATE TABLE in T-SQL -> SQLite (IDENTITY, (max), CLUSTERED, ON [PRIMARY], NOCASE text)."""
    name, i = qualified_name(toks, 2)
    open_ = i
    while not is_op(toks[open_], "("):
        open_ += 1
    close = match_paren(toks, open_)
    items = split_commas(toks[open_ + 1:close])
    identity = None
    cols, constraints = [], []
    for item in items:
        if not item:
            continue
        if is_kw(item[0], "CONSTRAINT", "PRIMARY", "UNIQUE", "FOREIGN", "CHECK", "INDEX"):
            constraints.append(item)
            continue
        col = bare_name(item[0])
        k = 1
        tname = bare_name(item[k]).lower() if k < len(item) else ""
        k += 1
        size = ""
        if k < len(item) and is_op(item[k], "("):
            c = match_paren(item, k)
            inner = decl_text(item[k + 1:c])
            size = "" if inner.lower() == "max" else "(" + inner + ")"
            k = c + 1
        decl = tname + size
        rest = []
        is_identity = False
        while k < len(item):
            t = item[k]
            if is_kw(t, "IDENTITY"):
                is_identity = True
                if k + 1 < len(item) and is_op(item[k + 1], "("):
                    k = match_paren(item, k + 1)
            elif is_kw(t, "CLUSTERED", "NONCLUSTERED", "ROWGUIDCOL", "SPARSE"):
                pass
            elif is_kw(t, "COLLATE"):
                k += 1
            elif is_kw(t, "PRIMARY") and is_identity:
                k += 1
            elif is_kw(t, "CONSTRAINT") and k + 2 < len(item) and is_kw(item[k + 2], "PRIMARY") and is_identity:
                k += 3
            elif is_kw(t, "CONSTRAINT") and k + 2 < len(item) and is_kw(item[k + 2], "DEFAULT"):
                k += 1
            elif is_kw(t, "DEFAULT") and k + 1 < len(item) and is_kw(item[k + 1], "CURRENT_TIMESTAMP"):
                rest += [t, Tok("op", "("), Tok("id", "getdate"), Tok("op", "("), Tok("op", ")"), Tok("op", ")")]
                k += 1
            elif is_kw(t, "DEFAULT") and k + 2 < len(item) and item[k + 1].kind == "id" and is_op(item[k + 2], "("):
                c = match_paren(item, k + 2)
                rest += [t, Tok("op", "(")] + item[k + 1:c + 1] + [Tok("op", ")")]
                k = c
            else:
                rest.append(t)
            k += 1
        if is_identity:
            identity = col
            cols.append("%s INTEGER PRIMARY KEY AUTOINCREMENT %s" % (quote_ident(col), join_sql(rest)))
        else:
            coll = " COLLATE NOCASE" if any(x in tname for x in TEXT_TYPES) else ""
            cols.append("%s %s%s %s" % (quote_ident(col), decl, coll, join_sql(rest)))
    for item in constraints:
        k = 2 if is_kw(item[0], "CONSTRAINT") else 0
        head = item[k:]
        if is_kw(head[0], "FOREIGN", "INDEX"):
            continue
        words = [t for t in head if not is_kw(t, "CLUSTERED", "NONCLUSTERED")]
        w = next((x for x, t in enumerate(words) if is_kw(t, "WITH", "ON")), None)
        if w is not None:
            words = words[:w]
        if is_kw(words[0], "PRIMARY") and identity is not None:
            keycols = [bare_name(t).lower() for t in words if t.kind in ("id", "qid") and not is_kw(
                t, "PRIMARY", "KEY", "ASC", "DESC")]
            if keycols == [identity.lower()]:
                continue
            words = [Tok("id", "UNIQUE")] + words[2:]
        cols.append(join_sql(words))
    return "CREATE TABLE %s (%s)" % (quote_ident(name), ", ".join(cols))


def alter_table_tokens(toks):
    """ALTER TABLE t ADD col type -> ALTER TABLE t ADD COLUMN col type."""
    _, i = qualified_name(toks, 2)
    if i + 1 < len(toks) and is_kw(toks[i], "ADD") and not is_kw(toks[i + 1], "COLUMN", "CONSTRAINT"):
        return toks[:i + 1] + [Tok("id", "COLUMN")] + toks[i + 1:]
    return toks


def split_go(script):
    """Splits a script on lines that are just GO."""
    parts, cur = [], []
    for line in script.splitlines():
        if line.strip().upper() == "GO":
            parts.append("\n".join(cur))
            cur = []
        else:
            cur.append(line)
    parts.append("\n".join(cur))
    return [p for p in parts if p.strip()]
