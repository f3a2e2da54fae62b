' Computes a full set of divider, multiplier and fraction values for a clock chain made of a
' system-clock stage, up to four analog PLL stages and per-reference digital stages, and reports
' out-of-range results through the _e_* and _error_dpll Boolean flags. wizard() sets the order:
' initialize_targetvalues, then solve_spfd and solve_sk for the system stage, then solve_apll,
' solve_sdmholes and solve_ftw for the analog stages, and finally solve_dpfd followed by
' solve_dpll for each enabled reference. All state lives in public fields, and each solver reads
' what earlier ones wrote, so the call order matters. Exact frequency ratios are kept by scaling
' decimal strings to integers with integerize, splitting them into prime factors with Primes and
' cancelling shared factors with cancel.
Imports System.Math
Imports System.Numerics

Public Class Wizard

    Public _fin As Numerics.BigInteger() = {0, 0, 0, 0}
    Public _fouta As Numerics.BigInteger() = {0, 0, 0, 0}
    Public _foutb As Numerics.BigInteger() = {0, 0, 0, 0}

    ''' <summary>
    ''' Target for the system-stage PFD frequency; solve_spfd aims for it, and the retry loops in
    ''' wizard and solve_sdmholes lower it step by step.
    ''' </summary>
    Public spfd_set As Double = 150000000
    ''' <summary>
    ''' Target for _spfd * _k used by solve_sk; solve_sdmholes lowers it by one _spfd per pass and
    ''' resets it to the _svcolim maximum.
    ''' </summary>
    Public svco_set = 2415000000.0
    ''' <summary>
    ''' Per-reference target for the digital PFD; solve_dpfd copies it into dpfd_set_var at the
    ''' start of each pass and divides the scaled reference by that copy to pick _r.
    ''' </summary>
    Public dpfd_set As Double() = {200000, 200000, 200000, 200000}
    Public dpfd_set_var As Double() = {200000, 200000, 200000, 200000}
    ''' <summary>
    ''' Per-PLL target for the analog PFD; solve_apll rounds pdist / apfd_set up to get _m, solve_sk
    ''' rewrites indices 0 and 1, and solve_apll rewrites an entry when its integer ratio stops
    ''' matching _isdm.
    ''' </summary>
    Public apfd_set As Double() = {320000000, 320000000, 320000000, 320000000}
    ''' <summary>
    ''' Per-PLL VCO search start; each value equals the lower bound in the matching _vcolim row, so
    ''' solve_apll skips its downward search until something raises the target above that bound.
    ''' </summary>
    Public vco_set As Double() = {2424000000, 3232000000, 4040000000, 4848000000}

    Public _j0 As UShort = 0
    Public _j1 As UShort = 0
    Public _k As UShort = 0

    ''' <summary>
    ''' Per-reference divider chosen by solve_dpfd; _dpfd(ref) is ref * N_in / (D_in * _r(ref)), and
    ''' solve_dpll adds its prime factors to the numerator side of the DPLL ratio.
    ''' </summary>
    Public _r As UInt32() = {1, 1, 1, 1}
    ''' <summary>
    ''' _frac, _mod and _n are indexed (reference, PLL) and filled by solve_dpll: _n is the integer
    ''' part of the reduced DPLL ratio, _frac / _mod its remainder.
    ''' </summary>
    Public _frac(3, 3) As UInt32
    Public _mod(3, 3) As UInt32
    Public _n As UInt32(,) = {{1, 1, 1, 1}, {1, 1, 1, 1}, {1, 1, 1, 1}, {1, 1, 1, 1}}
    ''' <summary>
    ''' Per-PLL integer and fractional parts used in 2 * _svco / (_isdm + _fsdm) to derive apfd_set;
    ''' solve_apll resets _fsdm to its minimum when the integer part no longer matches.
    ''' </summary>
    Public _isdm As UShort() = {7, 7, 7, 7}
    Public _fsdm As Double() = {0.1, 0.1, 0.1, 0.1}
    ''' <summary>
    ''' _ftw, _m and _p hold per-PLL results of solve_ftw and solve_apll; _m and _p keep their old
    ''' values when solve_apll flags an error.
    ''' </summary>
    Public _ftw(3) As UInt32
    Public _m(3) As UShort
    Public _p(3) As UShort

    Public _qa As UShort() = {1, 1, 1, 1}
    Public _qb As UShort() = {1, 1, 1, 1}
    ''' <summary>
    ''' Each *lim array holds {minimum, maximum}; the two-dimensional ones hold one such pair per
    ''' row, indexed by reference or PLL.
    ''' </summary>
    Public _jlim As UShort() = {1, 8}
    Public _klim As UShort() = {4, 255}
    Public _rlim As UInt32(,) = {{1, 1048576}, {1, 1048576}, {1, 1048576}, {1, 1048576}}
    Public _fraclim As UInt32() = {0, 8388607}
    Public _modlim As UInt32() = {0, 8388607}
    Public _nlim As UInt32() = {100, 262143}
    Public _mlim As UShort() = {1, 256}
    Public _plim As UShort() = {3, 11}
    ''' <summary>
    ''' Candidate dividers tried one by one in solve_apll; the largest equals _plim(1), which the
    ''' out-of-band placeholder in solve_apll depends on.
    ''' </summary>
    Public _pdiv As UShort() = {3, 4, 5, 6, 7, 8, 9, 10, 11}
    Public _qlim As UShort() = {1, 1024}
    Public _isdmlim As UShort() = {6, 12}
    Public _fsdmlim As Double() = {0.1, 0.9}

    ''' <summary>
    ''' Decimal text of the system input, reference, distribution, DPLL and output frequencies;
    ''' integerize reads it with the current culture's decimal separator, so it must be written in
    ''' that culture's format.
    ''' </summary>
    Public _sinstr As String = ""
    Public _refstr As String() = {"", "", "", ""}
    Public _diststr As String() = {"", "", "", ""}
    Public _dpllstr As String() = {"", "", "", ""}
    Public _outastr As String() = {"", "", "", ""}
    Public _outbstr As String() = {"", "", "", ""}
    Public _ref As Double() = {1, 1, 1, 1}
    Public _dpfd As Double() = {1, 1, 1, 1}
    Public _apfd As Double() = {1, 1, 1, 1}
    Public _vco As Double() = {1, 1, 1, 1}
    Public _dist As Double() = {1, 1, 1, 1}
    Public _outbase As Double() = {1, 1, 1, 1}
    Public _outa As Double() = {1, 1, 1, 1}
    Public _outb As Double() = {1, 1, 1, 1}
    ''' <summary>
    ''' _sin is the system-stage input, _spfd is _sin doubled or divided by a power of two, and
    ''' _svco is _spfd * _k.
    ''' </summary>
    Public _sin As Double = 1
    Public _spfd As Double = 1
    Public _svco As Double = 1
    Public _sxtal As Boolean = False

    Public _dpfdlim As Double() = {2000, 200000}
    Public _apfdlim As Double() = {100000000, 405000000}
    ''' <summary>
    ''' One {min, max} VCO band per PLL; the bands meet end to end, so each PLL searches a different
    ''' range.
    ''' </summary>
    Public _vcolim As Double(,) = {{2424000000, 3232000000}, {3232000000, 4040000000}, {4040000000, 4848000000}, {4848000000, 5656000000}}
    Public _distlim As Double(,) = {{0, 1250000000}, {0, 1250000000}}
    Public _outlim As Double() = {0, 1000000000}
    ''' <summary>
    ''' Range of _sin inside which solve_spfd may double the input instead of dividing it.
    ''' </summary>
    Public _sdublim As Double() = {16000000, 75000000}
    Public _spfdlim As Double() = {1250000, 150000000}
    Public _svcolim As Double() = {2250000000, 2415000000}

    ''' <summary>
    ''' Error flags indexed like the values they guard; the *_set flags mark a target that had to be
    ''' moved, the others a result outside its limits.
    ''' </summary>
    Public _error_dpll(3, 3) As Boolean
    Public _e_sys_pfd As Boolean = False
    Public _e_sys_pfd_set As Boolean = False
    Public _e_sys_vco As Boolean = False
    Public _e_sys_vco_set As Boolean = False
    Public _e_apll_vco(3) As Boolean
    Public _e_apll_vco_set(3) As Boolean
    Public _e_dco_ftw_set(3) As Boolean
    Public _e_dpfd_set(3) As Boolean
    ''' <summary>
    ''' Set by the caller; wizard solves only references with _enabled_ref set and, for each, PLL
    ''' slots 0 and 1 with _enabled_pll set.
    ''' </summary>
    Public _enabled_ref(3) As Boolean
    Public _enabled_pll(3, 3) As Boolean

    ''' <summary>
    ''' Numerator/denominator scaling: _fec_in_* scales each reference, _fec_out_* each PLL output,
    ''' and output A or B is _outbase * _fec_out_n / (_fec_out_d * _sclr_outa or _sclr_outb).
    ''' </summary>
    Public _fec_in_n As Array = {1.0, 1.0, 1.0, 1.0}
    Public _fec_in_d As Array = {1.0, 1.0, 1.0, 1.0}
    Public _fec_out_n As Array = {1.0, 1.0, 1.0, 1.0}
    Public _fec_out_d As Array = {1.0, 1.0, 1.0, 1.0}
    Public _sclr_outa As Double() = {1.0, 1.0, 1.0, 1.0}
    Public _sclr_outb As Array = {1.0, 1.0, 1.0, 1.0}
    ''' <summary>
    ''' _ref_double(i) is _ref(i) * _fec_in_n(i) / _fec_in_d(i), filled by initialize_targetvalues.
    ''' </summary>
    Public _ref_double As Double() = {1.0, 1.0, 1.0, 1.0}
    Public _rnd_b As Array = {False, False, False, False}

    ''' <summary>
    ''' Returns the lowest frequency that is a whole multiple of both output A and output B of a
    ''' PLL. The ratio _sclr_outa : _sclr_outb is reduced by cancelling shared prime factors, so
    ''' _scaler becomes their greatest common divisor. Example: divisors 6 and 4 reduce to 3 : 2,
    ''' _scaler is 6 / 3 = 2, and with _outbase 100 MHz and unit scaling the result is 50 MHz, which
    ''' is 3 × 16.67 MHz and 2 × 25 MHz. Above the PLL's maximum in _distlim, the A-output frequency
    ''' alone is returned.
    ''' </summary>
    Public Function compatibility(_pll As UShort) As Double
        Dim _distance As Double = 0
        Dim _scaler As Double = 1
        Dim _reduced As Numerics.BigInteger()
        Dim _pout(0 To 2) As Numerics.BigInteger
        ' Convert.ToInt64 turns the divisors into whole numbers so Primes can factor them.
        _pout(0) = Convert.ToInt64(_sclr_outa(_pll))
        _pout(1) = Convert.ToInt64(_sclr_outb(_pll))
        _reduced = cancel(Primes(_pout(0)), Primes(_pout(1)))
        _scaler = _sclr_outa(_pll) / CDbl(_reduced(0))
        _distance = (_outbase(_pll) * _fec_out_n(_pll)) / (_fec_out_d(_pll) * _scaler)
        If _distance <= _distlim(_pll, 1) Then
            Return _distance
        Else
            If _rnd_b(_pll) = True Then
            End If
            Return (_outbase(_pll) * _fec_out_n(_pll)) / (_fec_out_d(_pll) * _sclr_outa(_pll).ToString)
        End If
    End Function

    ''' <summary>
    ''' Same common-multiple test as compatibility, returned as Visual Basic's Boolean-as-number: -1
    ''' when the common frequency fits under the distribution maximum, 0 when it does not.
    ''' </summary>
    Public Function compatible(_pll As UShort) As Double
        Dim _scaler As Double = 1
        Dim _reduced As Numerics.BigInteger()
        Dim _pout(0 To 2) As Numerics.BigInteger
        _pout(0) = Convert.ToInt64(_sclr_outa(_pll))
        _pout(1) = Convert.ToInt64(_sclr_outb(_pll))
        _reduced = cancel(Primes(_pout(0)), Primes(_pout(1)))
        _scaler = _sclr_outa(_pll) / CDbl(_reduced(0))
        If ((_outbase(_pll) * _fec_out_n(_pll)) / (_fec_out_d(_pll) * _scaler)) <= _distlim(_pll, 1) Then
            Return -1
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Removes only the first element equal to objElement and returns a new array of objType; an
    ''' absent element leaves the contents unchanged. cancel relies on this to drop one matching
    ''' prime per step, and solve_apll to drop one candidate at a time.
    ''' </summary>
    Public Function RemoveElementFromArray(objArray As Array, objElement As Object, objType As Type)
        Dim objAL As ArrayList = New ArrayList(objArray)
        objAL.Remove(objElement)
        Return objAL.ToArray(objType)
    End Function

    ''' <summary>
    ''' Derives the output and scaled reference frequencies from the base inputs and clears the
    ''' per-PLL and per-reference target-moved flags; solve_apll reads _outa and _outb and
    ''' validate_dpfd_min reads _ref_double, so this runs first.
    ''' </summary>
    Public Sub initialize_targetvalues()
        For i = 0 To 3 Step 1
            _outa(i) = (_outbase(i) * _fec_out_n(i)) / (_fec_out_d(i) * _sclr_outa(i))
            _outb(i) = (_outbase(i) * _fec_out_n(i)) / (_fec_out_d(i) * _sclr_outb(i))

            _ref_double(i) = (_ref(i) * _fec_in_n(i)) / _fec_in_d(i)

        Next
        _spfd = spfd_set
        ' Integer zeros assigned to Boolean arrays become False; each assignment creates a new
        ' four-element array.
        _e_apll_vco_set = {0, 0, 0, 0}
        _e_dco_ftw_set = {0, 0, 0, 0}
        _e_dpfd_set = {0, 0, 0, 0}
    End Sub

    ''' <summary>
    ''' Turns the reference text and the PLL's DPLL text into two integers with the same ratio by
    ''' multiplying both by one power of ten, taken from whichever string has more characters after
    ''' the separator. Example: "10.5" and "122.88" give the exponent 6 - 1 - 3 = 2, so the result
    ''' is 1050 and 12288. A string without a separator has IndexOf -1 and counts as Length + 1
    ''' characters, which still yields whole numbers, only with extra zeros.
    ''' </summary>
    Public Function integerize(ByVal ref As UShort, ByVal pll As UShort)
        Dim _scaled(0 To 1) As Numerics.BigInteger
        Dim _f As Numerics.BigInteger
        Dim _l As Numerics.BigInteger
        Dim _sep = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
        Dim _dpllbase = _dpllstr(pll)
        If ((_refstr(ref).Length - _refstr(ref).IndexOf(_sep)) > (_dpllbase.Length - _dpllbase.IndexOf(_sep))) Then
            _f = Math.Round(Convert.ToDouble(_refstr(ref)) * (10 ^ (_refstr(ref).Length - 1 - _refstr(ref).IndexOf(_sep))))
            _l = Math.Round(Convert.ToDouble(_dpllbase) * (10 ^ (_refstr(ref).Length - 1 - _refstr(ref).IndexOf(_sep))))
        Else
            _f = Math.Round(Convert.ToDouble(_refstr(ref)) * (10 ^ (_dpllbase.Length - 1 - _dpllbase.IndexOf(_sep))))
            _l = Math.Round(Convert.ToDouble(_dpllbase) * (10 ^ (_dpllbase.Length - 1 - _dpllbase.IndexOf(_sep))))
        End If
        _scaled(0) = _f
        _scaled(1) = _l
        Return _scaled
    End Function

    ''' <summary>
    ''' Same scaling as integerize with the system input text _sinstr in place of the DPLL text;
    ''' element 0 is the reference, element 1 the system input.
    ''' </summary>
    Public Function integerize_sys(ByVal ref As UShort)
        Dim _scaled(0 To 1) As Numerics.BigInteger
        Dim _f As Numerics.BigInteger
        Dim _l As Numerics.BigInteger
        Dim _sep = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
        If ((_refstr(ref).Length - _refstr(ref).IndexOf(_sep)) > (_sinstr.Length - _sinstr.IndexOf(_sep))) Then
            _f = Math.Round(Convert.ToDouble(_refstr(ref)) * (10 ^ (_refstr(ref).Length - 1 - _refstr(ref).IndexOf(_sep))))
            _l = Math.Round(Convert.ToDouble(_sinstr) * (10 ^ (_refstr(ref).Length - 1 - _refstr(ref).IndexOf(_sep))))
        Else
            _f = Math.Round(Convert.ToDouble(_refstr(ref)) * (10 ^ (_sinstr.Length - 1 - _sinstr.IndexOf(_sep))))
            _l = Math.Round(Convert.ToDouble(_sinstr) * (10 ^ (_sinstr.Length - 1 - _sinstr.IndexOf(_sep))))
        End If
        _scaled(0) = _f
        _scaled(1) = _l
        Return _scaled
    End Function

    ''' <summary>
    ''' Euclid's algorithm; BigInteger.ModPow(a, 1, c) is a mod c. Example: (12, 18) steps through
    ''' (18, 12), (12, 6), (6, 0) and returns 6.
    ''' </summary>
    Public Function _gcd(ByVal a As Numerics.BigInteger, ByVal b As Numerics.BigInteger)
        While b <> 0
            Dim c = b
            b = BigInteger.ModPow(a, 1, c)
            a = c
        End While
        Return a
    End Function

    ''' <summary>
    ''' Least common multiple as a * b / gcd; (4, 6) gives 24 / 2 = 12.
    ''' </summary>
    Public Function _lcm(ByVal a As Numerics.BigInteger, ByVal b As Numerics.BigInteger)
        Return BigInteger.Divide(BigInteger.Multiply(a, b), _gcd(a, b))
    End Function

    ''' <summary>
    ''' Returns the smallest factor of number that is at least 2, or 1 when trial division finds
    ''' none, which Primes reads as "the rest is prime". Even numbers return 2 at once; odd ones are
    ''' tried against 3, 4, 5, ... up to about the square root plus 2, computed as Exp(Log(number) /
    ''' 2). Example: 45 gives a bound of about 8.7 and 45 Mod 3 = 0 returns 3. For 1 the bound is 3,
    ''' the loop never runs and 1 is returned.
    ''' </summary>
    Public Function Prime(ByVal number As BigInteger)
        Dim m As Numerics.BigInteger = 3
        Dim n As Numerics.BigInteger = 0
        If number Mod 2 = 0 Then
            m = 2
            Return m
        End If
        n = Math.Exp(BigInteger.Log(number) / 2) + 2
        While m < n
            If number Mod m = 0 Then
                Return m
            End If
            m = m + 1
        End While
        m = 1
        Return m
    End Function

    ''' <summary>
    ''' Splits number into prime factors in ascending order, repeats included, by dividing out
    ''' Prime's smallest factor until Prime returns 1, then appending the remaining quotient if it
    ''' is above 1. Example: 360 yields 2, 2, 2, then 45 yields 3, 15 yields 3, and Prime(5) finds
    ''' nothing, so 5 is appended: {2, 2, 2, 3, 3, 5}. An input of 1 gives an empty array, which
    ''' cancel multiplies out to 1.
    ''' </summary>
    Public Function Primes(ByVal number As BigInteger)
        Dim tmpNumber = number
        Dim primeList() As Numerics.BigInteger = {}
        Dim tmpPrime As Numerics.BigInteger

        ' Zero or negative input returns {1}, so it contributes a factor of 1 wherever the list is
        ' multiplied out.
        If number <= 0 Then
            Return New Numerics.BigInteger() {1}
        End If

        tmpPrime = Prime(number)

        While tmpPrime <> 1
            ReDim Preserve primeList(primeList.Length)
            primeList(primeList.Length - 1) = tmpPrime
            tmpNumber = BigInteger.Divide(tmpNumber, tmpPrime)
            tmpPrime = Prime(tmpNumber)
        End While
        If tmpNumber > 1 Then
            ReDim Preserve primeList(primeList.Length)
            primeList(primeList.Length - 1) = tmpNumber
        End If
        Return primeList
    End Function

    ''' <summary>
    ''' Reduces a fraction whose numerator and denominator are given as prime-factor lists: each
    ''' numerator factor also found in the denominator is removed once from both, and the rest are
    ''' multiplied out. Element 0 is the numerator, element 1 the denominator, element 2 stays 0.
    ''' Example: {2, 2, 3} over {2, 5} becomes {2, 3} over {5}, returning 6 and 5.
    ''' </summary>
    Public Function cancel(ByVal pnum() As BigInteger, ByVal pdenom() As BigInteger)
        Dim gnum() As BigInteger = pnum
        Dim gdenom() As BigInteger = pdenom
        Dim resultnum As BigInteger = 1
        Dim resultdenom As BigInteger = 1
        Dim _dout(0 To 2) As Numerics.BigInteger
        Dim gp As BigInteger
        gp = 0
        While gp < gnum.Length
            ' Array.Find returns the default BigInteger 0 when nothing matches, and a prime factor
            ' is never 0, so a non-zero result means a match. gp is not advanced after a removal
            ' because the next factor has moved into position gp.
            If Array.Find(gdenom, Function(s) s.Equals(gnum(gp))) <> 0 Then
                gdenom = RemoveElementFromArray(gdenom, gnum(gp), GetType(BigInteger))
                gnum = RemoveElementFromArray(gnum, gnum(gp), GetType(BigInteger))
            Else
                gp = gp + 1
            End If
        End While
        For Each number As BigInteger In gnum
            resultnum = BigInteger.Multiply(resultnum, number)
        Next
        For Each number As BigInteger In gdenom
            resultdenom = BigInteger.Multiply(resultdenom, number)
        Next
        _dout(0) = resultnum
        _dout(1) = resultdenom
        Return _dout
    End Function

    ''' <summary>
    ''' Chooses _j0 and _j1 so that _spfd = _sin * (2 * _j0 + (1 - _j0) / 2 ^ _j1): _j0 = 1 doubles
    ''' _sin, _j0 = 0 divides it by 2 ^ _j1. Example: _sin 300 MHz with target 150 MHz gives _j1 = 1
    ''' and _spfd 150 MHz; _sin 50 MHz, inside _sdublim and at most half of 150 MHz, gives _j0 = 1
    ''' and _spfd 100 MHz. _e_sys_pfd reports an _spfd outside _spfdlim.
    ''' </summary>
    Public Sub solve_spfd()
        Dim _dtemp As Double
        Dim _j0max As Double = 3
        ' Later passes overwrite earlier ones, so _j0max ends as the largest shift from 0 to 3 for
        ' which _sin / 2 ^ shift stays at or above the threshold.
        For i = 0 To 2 Step 1
            If _sin / 2 ^ (3 - i) < 2.9411764705882355 Then
                _j0max = 3 - i - 1
            End If
        Next
        If _sin > spfd_set Then
            _j0 = 0
            ' The ceiling of log2 of the ratio is the smallest power-of-two division that brings
            ' _sin to the target or below.
            _j1 = Ceiling(Log10(_sin / spfd_set) / Log10(2))
            ' When the cap stops the division short, _spfd stays above spfd_set and _e_sys_pfd_set
            ' records the missed target.
            If _j1 > _j0max Then
                _j1 = Round(_j0max)
                _e_sys_pfd_set = 1
            Else
                _e_sys_pfd_set = 0
            End If
        Else
            ' Doubling is allowed only inside _sdublim and when the doubled value does not exceed
            ' spfd_set.
            If _sin < _sdublim(0) Or _sin > _sdublim(1) Then
                _j0 = 0
            Else
                If _sin <= (spfd_set / 2) Then
                    _j0 = 1
                Else
                    _j0 = 0
                End If
            End If
            _j1 = 0
            _e_sys_pfd_set = 0
        End If
        _dtemp = _sin * (2 * _j0 + 1 / (2 ^ _j1) * (1 - _j0))
        _spfd = _dtemp
        If _dtemp >= _spfdlim(0) And _dtemp <= _spfdlim(1) Then
            _e_sys_pfd = 0
        Else
            _e_sys_pfd = 1
        End If
    End Sub

    ''' <summary>
    ''' Picks _k so that _svco = _spfd * _k approaches svco_set from below, then clamps it to _klim.
    ''' Example: _spfd 150 MHz and svco_set 2415 MHz give Floor(16.1) = 16 and _svco 2400 MHz,
    ''' inside _svcolim. With _svco in range, apfd_set for PLLs 0 and 1 becomes 2 * _svco / (_isdm +
    ''' _fsdm), e.g. 4800 MHz / 7.1 ≈ 676.06 MHz.
    ''' </summary>
    Public Sub solve_sk()
        Dim t_k As Double = Floor(svco_set / _spfd)
        Dim _dtemp As Double
        ' Rounding down can fall under the minimum; then the next larger multiplier is used and
        ' _e_sys_vco_set records that the target was exceeded.
        If t_k * _spfd < _svcolim(0) Then
            _e_sys_vco_set = 1
            t_k = Ceiling(svco_set / _spfd)
        Else
            _e_sys_vco_set = 0
        End If
        If t_k < _klim(0) Then
            _k = _klim(0)
        Else
            If t_k > _klim(1) Then
                _k = _klim(1)
            Else
                _k = Convert.ToInt16(t_k)
            End If
        End If
        _dtemp = _spfd * _k
        _svco = _dtemp
        If _dtemp >= _svcolim(0) And _dtemp <= _svcolim(1) Then
            _e_sys_vco = 0
            For i = 0 To 1 Step 1
                apfd_set(i) = 2 * _svco / (_isdm(i) + _fsdm(i))
            Next
        Else
            _e_sys_vco = 1
        End If
    End Sub

    ''' <summary>
    ''' For each listed PLL, searches a divider p from _pdiv and a VCO frequency pdist such that
    ''' pdist is a whole multiple of p times the common output frequency, pdist / p stays under the
    ''' distribution maximum and the needed output division fits _qlim. It then derives qa, qb and
    ''' _m and commits them to the fields only when no check below fails.
    ''' </summary>
    Public Sub solve_apll(plls() As UShort)
        For Each pll As UShort In plls


            Dim dpownow As UShort
            Dim p_div() As UShort
            Dim dpowarray() As UShort
            Dim pdist As Double
            Dim dpowk As Double

            Dim qa As UShort
            Dim qb As UShort
            Dim mdiv As UShort
            Dim qtemp As Double
            Dim combined_compatibility As Double

            ReDim p_div(_pdiv.Length - 1)
            _e_apll_vco(pll) = 0

            ' Every candidate VCO is built as a multiple of p times this common frequency.
            combined_compatibility = compatibility(pll)

            ' Each pass tries all dividers at the current vco_set; if none passes, vco_set drops
            ' by one common-frequency step, clamped at the band minimum, where the loop ends.
            Do While vco_set(pll) > _vcolim(pll, 0)
                ReDim p_div(_pdiv.Length - 1)
                _pdiv.CopyTo(p_div, 0)
                Dim dpowvalues(p_div.Length - 1) As Double
                ReDim dpowarray(0)
                For index = 0 To p_div.Length - 1 Step 1
                    ' Smallest multiple of p * combined_compatibility at or above vco_set.
                    ' Example: vco_set 2424 MHz, p 5 and a common 50 MHz give 5 * Ceiling(2424 /
                    ' 250) * 50 = 2500 MHz.
                    dpowk = p_div(index) * Ceiling(vco_set(pll) / (p_div(index) * combined_compatibility)) * combined_compatibility
                    If dpowk <= _vcolim(pll, 1) Then
                        dpowvalues(index) = dpowk
                    Else
                        ' The placeholder is _plim(1) * 1.01 * the distribution maximum; since no
                        ' divider in _pdiv exceeds _plim(1), placeholder / p lies above that
                        ' maximum and the candidate is rejected below.
                        dpowvalues(index) = _plim(1) * (_distlim(pll, 1) * 1.01)
                    End If
                Next
                ' Tries candidates from the lowest VCO upward, removing each rejected value with
                ' its divider so both arrays stay index-aligned; Array.IndexOf returns the first
                ' match, so on a tie the smaller divider wins.
                While dpowvalues.Length > 0
                    pdist = dpowvalues.Min()
                    dpownow = p_div(Array.IndexOf(dpowvalues, pdist))
                    If (pdist / dpownow) > _distlim(pll, 1) Or (Math.Ceiling(pdist / (dpownow * combined_compatibility))) > _qlim(1) Then
                        dpowvalues = RemoveElementFromArray(dpowvalues, pdist, GetType(Double))
                        p_div = RemoveElementFromArray(p_div, dpownow, GetType(UShort))
                        _e_apll_vco(pll) = 1
                    Else
                        _e_apll_vco(pll) = 0
                        Exit While
                    End If
                End While

                ' An accepted candidate ends the search; otherwise the emptied list leads to a
                ' lower vco_set.
                If _e_apll_vco(pll) = False Then
                    Exit Do
                End If
                If dpowvalues.Length = 0 Then
                    _e_apll_vco_set(pll) = 1
                    vco_set(pll) -= combined_compatibility
                    If vco_set(pll) < _vcolim(pll, 0) Then
                        vco_set(pll) = _vcolim(pll, 0)
                    End If
                End If
            Loop

            ' At the band minimum the search runs once more without the placeholder, so the result
            ' may lie above the band and is caught by the range check below; with vco_set still at
            ' its initial value this is the path taken.
            If vco_set(pll) = _vcolim(pll, 0) Then
                ReDim p_div(_pdiv.Length - 1)
                _pdiv.CopyTo(p_div, 0)
                Dim dpowvalues(p_div.Length - 1) As Double
                For index = 0 To p_div.Length - 1 Step 1
                    dpowvalues(index) = p_div(index) * Ceiling(vco_set(pll) / (p_div(index) * combined_compatibility)) * combined_compatibility
                Next
                While dpowvalues.Length > 0
                    pdist = dpowvalues.Min()
                    dpownow = p_div(Array.IndexOf(dpowvalues, pdist))
                    If (pdist / dpownow) > _distlim(pll, 1) Or (Math.Ceiling(pdist / (dpownow * combined_compatibility))) > _qlim(1) Then
                        dpowvalues = RemoveElementFromArray(dpowvalues, pdist, GetType(Double))
                        p_div = RemoveElementFromArray(p_div, dpownow, GetType(UShort))
                        _e_apll_vco(pll) = 1
                    Else
                        _e_apll_vco(pll) = 0
                        Exit While
                    End If
                End While
            End If
            ' PLL 0's chosen VCO pushes PLL 1's target to at least 50,000,000 above it, which
            ' affects PLL 1 when it is solved later in this list or in a later call.
            If pll = 0 Then
                If pdist > vco_set(1) - 50000000 Then
                    vco_set(1) = pdist + 50000000
                End If
            End If
            ' Distribution frequency, e.g. 2500 MHz / 5 = 500 MHz.
            _dist(pll) = pdist / dpownow
            _diststr(pll) = Convert.ToString(pdist / dpownow)

            ' Output divider rounded to the nearest whole number and clamped to _qlim; an output
            ' at zero or below gets 1. Example: 500 MHz distribution and 100 MHz output A give qa
            ' = 5.
            If _outa(pll) > 0 Then
                qtemp = Round(pdist / (dpownow * _outa(pll)))
                If qtemp > _qlim(1) Then
                    qa = _qlim(1)
                Else
                    If qtemp < _qlim(0) Then
                        qa = _qlim(0)
                    Else
                        qa = Convert.ToInt16(qtemp)
                    End If
                End If
            Else
                qa = 1
            End If

            If _outb(pll) > 0 Then
                qtemp = Round(pdist / (dpownow * _outb(pll)))
                If qtemp > _qlim(1) Then
                    qb = _qlim(1)
                Else
                    If qtemp < _qlim(0) Then
                        qb = _qlim(0)
                    Else
                        qb = Convert.ToInt16(qtemp)
                    End If
                End If
            Else
                qb = 1
            End If

            ' Smallest _m that keeps pdist / _m at or below apfd_set.
            mdiv = Convert.ToInt16(Ceiling(pdist / apfd_set(pll)))

            ' If the integer part of 2 * _svco over the resulting analog PFD no longer equals
            ' _isdm, _fsdm is reset to its minimum and apfd_set recomputed; the flags block this
            ' result, the new target applies on the next solve_apll call, and wizard calls
            ' solve_apll twice in a row.
            If Floor(2 * _svco / (pdist / mdiv)) <> _isdm(pll) Then
                _e_dco_ftw_set(pll) = 1
                _e_apll_vco(pll) = 1
                _fsdm(pll) = _fsdmlim(0)
                apfd_set(pll) = 2 * _svco / (_isdm(pll) + _fsdm(pll))
            End If


            ' Any failure here keeps the previously committed _qa, _qb, _p, _m, _vco and _apfd.
            If pdist < _vcolim(pll, 0) Or pdist > _vcolim(pll, 1) Then _e_apll_vco(pll) = 1
            If qa < _qlim(0) Or qa > _qlim(1) Then _e_apll_vco(pll) = 1
            If qb < _qlim(0) Or qb > _qlim(1) Then _e_apll_vco(pll) = 1
            If mdiv < _mlim(0) Or mdiv > _mlim(1) Then _e_apll_vco(pll) = 1

            If Not (_e_apll_vco(pll) = True) Then
                _qa(pll) = qa
                _qb(pll) = qb
                _p(pll) = dpownow
                _m(pll) = mdiv
                _dist(pll) = pdist / dpownow
                _vco(pll) = pdist
                _apfd(pll) = pdist / mdiv
            End If

            ' The DPLL target text is output A's text times the committed _qa; integerize reads it
            ' later, so its digits after the separator set the scaling exponent.
            _dpllstr(pll) = Convert.ToString(Convert.ToDouble(_outastr(pll)) * _qa(pll))
        Next
    End Sub

    ''' <summary>
    ''' Returns True when PLL 0's VCO lies strictly inside a window (svco / (isdm + fmin) * (i - 1),
    ''' svco / (isdm + fmax) * i) for i from 7 up. The loop stops once the lower end reaches the
    ''' upper end; with _isdm 7 and _fsdm limits 0.1 and 0.9 that requires 0.8 * i &lt; 7.9, so i =
    ''' 7, 8 and 9 are checked.
    ''' </summary>
    Public Function find_sdmholes()
        Dim i As Short = 7
        Dim _result As Boolean = 0
        Do While _svco / (_isdm(0) + _fsdmlim(0)) * (i - 1) < _svco / (_isdm(0) + _fsdmlim(1)) * (i)
            If (_vco(0) > _svco / (_isdm(0) + _fsdmlim(0)) * (i - 1)) And (_vco(0) < _svco / (_isdm(0) + _fsdmlim(1)) * (i)) Then
                _result = 1
            End If
            i = i + 1
        Loop
        Return _result
    End Function

    ''' <summary>
    ''' Moves the system VCO and PLL 0 until PLL 0's VCO leaves every window found by find_sdmholes,
    ''' then solves all listed PLLs. Each pass lowers svco_set by one _spfd; if _svco leaves its
    ''' range, svco_set goes back to its maximum and PLL 0's target rises by one common-frequency
    ''' step, and if PLL 0 then fails, the targets are reset and spfd_set cut to 99 % of _spfd. The
    ''' loop also ends when the system PFD leaves its range.
    ''' </summary>
    Public Sub solve_sdmholes(plls() As UShort)
        ' A one-element array holding 0, so every step inside the loop acts on PLL 0; the plls
        ' argument is used only after the loop.
        Dim p_div() As UShort = New UInt16(0) {}
        Dim _compatibility As Double = compatibility(p_div(0))

        Do While (find_sdmholes() = True)
            svco_set -= _spfd
            solve_sk()
            If _e_sys_vco = True Then
                svco_set = _svcolim(1)
                solve_sk()
                vco_set(p_div(0)) += _compatibility
                solve_apll(p_div)
                If _e_apll_vco(p_div(0)) = True Then
                    svco_set = _svcolim(1)
                    vco_set(p_div(0)) = _vcolim(0, 0)
                    spfd_set = _spfd * 0.99
                    solve_spfd()
                    If _e_sys_pfd = True Then
                        Exit Do
                    End If
                    solve_sk()
                    solve_apll(p_div)
                End If
            End If
        Loop
        solve_apll(plls)
    End Sub

    ''' <summary>
    ''' Stores the fractional part of 2 * _svco / _apfd as a 30-bit fixed-point value. Example: a
    ''' ratio of 7.25 gives 0.25 * 2 ^ 30 = 268435456. It reads _apfd, so solve_apll must have
    ''' committed a result for the PLL first.
    ''' </summary>
    Public Sub solve_ftw(plls() As UShort)
        For Each pll As UShort In plls
            _ftw(pll) = Convert.ToInt32(Math.Round(((2 * _svco / _apfd(pll)) Mod 1) * 2 ^ 30))
        Next
    End Sub

    ''' <summary>
    ''' If the current divider puts the digital PFD under _dpfdlim(0), replaces it with
    ''' Floor(_ref_double / dpfd_set_var) and sets _e_dpfd_set; a zero divider is then raised to 1
    ''' so later divisions stay defined. Example: 10 MHz with a 200 kHz target gives 50.
    ''' </summary>
    Public Sub validate_dpfd_min(ByVal ref As UShort)
        If _ref_double(ref) / _r(ref) < _dpfdlim(0) Then
            _r(ref) = Convert.ToUInt32(Math.Floor(_ref_double(ref) / dpfd_set_var(ref)))
            _e_dpfd_set(ref) = 1
        End If
        If _r(ref) = 0 Then
            _r(ref) = 1
        End If
    End Sub

    ''' <summary>
    ''' For each reference, picks _r so the digital PFD is near dpfd_set while the listed PLLs' DPLL
    ''' fractions can get a small enough modulus, and moves _r off values that make _sin / _dpfd a
    ''' whole or near-whole number. Per PLL it factors the DPLL ratio, measures how far its reduced
    ''' denominator exceeds the modulus maximum, and tries to build _r from primes shared by those
    ''' ratios, falling back to the plain ratio to dpfd_set. It reads _m, _p and _dpllstr from
    ''' solve_apll, and solve_dpll reads the _r it writes.
    ''' </summary>
    Public Sub solve_dpfd(refs() As UShort, plls() As UShort)
        Dim _sxtalprimes As Integer() = {13, 17, 19, 23, 29}
        For Each ref In refs
            dpfd_set_var(ref) = dpfd_set(ref)
            Dim _mfrac(0 To 1) As Numerics.BigInteger
            Dim _mnum As Double = 1
            Dim _mdenom As Double = 1
            Dim _modlist() As Array = {}
            Dim _outputmaxnow As Double = 1

            _mnum = _fec_in_n(ref)
            _mdenom = _fec_in_d(ref)

            Dim _input_target_dpfd(0 To 1) As Numerics.BigInteger
            ' Element 0 holds _refstr(ref) and element 1 _sinstr, both scaled by the same power of
            ' ten.
            _input_target_dpfd = integerize_sys(ref)

            Dim _in_primes, _out_primes, _dpfd_primes, _priorjunk, _out_primes_dpfd_div As Numerics.BigInteger()


            Dim _priorjunknumerator As Numerics.BigInteger = Convert.ToInt64(_fec_in_n(ref))
            Dim _priorjunkdenominator As Numerics.BigInteger = Convert.ToInt64(_fec_in_d(ref))
            Dim _priordpfddenominator As Numerics.BigInteger = Convert.ToInt64(2 * _k)
            _in_primes = Primes(_input_target_dpfd(0)) 'This represents the sysclk frequency primes
            _dpfd_primes = Primes(_input_target_dpfd(1)) 'This represents the dpfd primes
            _in_primes = _in_primes.Concat(Primes(_priorjunknumerator)).ToArray() 'Adding N of the first junkstage
            _out_primes = _dpfd_primes.Concat(Primes(_priorjunkdenominator)).ToArray()
            _dpfd_primes = _dpfd_primes.Concat(Primes(_priorjunkdenominator)).ToArray() 'Adding D of the first junkstage
            _dpfd_primes = _dpfd_primes.Concat(Primes(_priordpfddenominator)).ToArray() 'Adding D of the k-divider
            ' Reduces (scaled _sin * D_in * 2 * _k) / (scaled reference * N_in); element 1 of the
            ' result, the reduced denominator, decides later whether _r may be moved.
            _input_target_dpfd = cancel(_dpfd_primes, _in_primes)
            _priorjunk = Primes(_input_target_dpfd(1))

            ' Builds the ratio solve_dpll reduces, without _r: (DPLL value * _p * N_out * D_in) /
            ' (reference * _m * _sclr_outa * N_in * D_out).
            For Each pll In plls
                Dim _input_target As Double = _dpllstr(pll)
                _mfrac = integerize(ref, pll)
                Dim _in_primes_pll As Numerics.BigInteger() = Primes(_mfrac(0))
                _in_primes_pll = _in_primes_pll.Concat(Primes(_m(pll))).ToArray()
                Dim _out_primes_m_div As BigInteger = _sclr_outa(pll)
                _in_primes_pll = _in_primes_pll.Concat(Primes(_out_primes_m_div)).ToArray()
                Dim _out_primes_N_Dm_Div(0 To 1) As Numerics.BigInteger
                _out_primes_N_Dm_Div(0) = Convert.ToInt64(_fec_in_n(ref))
                _out_primes_N_Dm_Div(1) = Convert.ToInt64(_fec_out_d(pll))
                _in_primes_pll = _in_primes_pll.Concat(Primes(_out_primes_N_Dm_Div(0))).ToArray()
                _in_primes_pll = _in_primes_pll.Concat(Primes(_out_primes_N_Dm_Div(1))).ToArray()
                _out_primes_dpfd_div = Primes(_mfrac(1))
                _out_primes_dpfd_div = _out_primes_dpfd_div.Concat(Primes(_p(pll))).ToArray()
                Dim _out_primes_N_Dm_Div_2(0 To 1) As Numerics.BigInteger
                _out_primes_N_Dm_Div_2(0) = Convert.ToInt64(_fec_out_n(pll))
                _out_primes_N_Dm_Div_2(1) = Convert.ToInt64(_fec_in_d(ref))
                _out_primes_dpfd_div = _out_primes_dpfd_div.Concat(Primes(_out_primes_N_Dm_Div_2(0))).ToArray()
                _out_primes_dpfd_div = _out_primes_dpfd_div.Concat(Primes(_out_primes_N_Dm_Div_2(1))).ToArray()
                _mfrac = cancel(_out_primes_dpfd_div, _in_primes_pll)
                Dim _m_denom_temp As Numerics.BigInteger = _mfrac(0)
                Dim _m_numer_temp As Numerics.BigInteger = _mfrac(1)
                ' How many times the reduced denominator exceeds the modulus maximum, rounded up;
                ' example: 20,000,000 / 8,388,607 ≈ 2.38 gives 3. In solve_dpll, primes of _r that
                ' also divide the denominator cancel out of it.
                Dim _modnumcheck = Ceiling(CDbl(_mfrac(1)) / _modlim(1))

                ' Only a PLL whose factor beats every earlier one and stays under the _r maximum
                ' adds its unreduced denominator factor list; a factor of 1 is never added because
                ' _outputmaxnow starts at 1.
                If _modnumcheck < _rlim(ref, 1) And _modnumcheck > _outputmaxnow Then
                    ReDim Preserve _modlist(_modlist.Length)
                    _modlist(_modlist.Length - 1) = _in_primes_pll
                    _outputmaxnow = _modnumcheck

                End If

            Next
            If _modlist.Length > 0 Then
                Dim _modulus_partial As UInt32() = {1048576, 1048576, 1048576}
                Dim _modorig1 As Double = _outputmaxnow
                If _outputmaxnow < _rlim(ref, 1) Then

                    Dim num() As Numerics.BigInteger = {}
                    ' num becomes a copy of the longest list in _modlist.
                    For Each _mlist In _modlist
                        Dim m As Numerics.BigInteger() = _mlist
                        If _mlist.Length > num.Length Then
                            ReDim num(_mlist.Length - 1)
                            Array.Copy(_mlist, num, _mlist.Length)
                        End If
                    Next

                    Dim array2 As BigInteger() = {}
                    ' array2 collects the primes of num that appear in every list of _modlist; a
                    ' prime repeated in num is added once per repeat, and Array.Find returning 0
                    ' again means not found.
                    For Each _moduloptimize As BigInteger In num
                        Dim f As Predicate(Of BigInteger) = Function(s) s.Equals(_moduloptimize)
                        Dim _moduloptimizer As Boolean = 1
                        For Each s As Numerics.BigInteger() In _modlist
                            If Array.Find(s, f) = 0 Then _moduloptimizer = 0
                        Next
                        If _moduloptimizer = True Then
                            ReDim Preserve array2(array2.Length)
                            array2(array2.Length - 1) = _moduloptimize
                        End If
                    Next

                    ' Three ways to build a modulus candidate from the shared primes: 0 multiplies
                    ' primes in ascending order and 1 in descending order, each until the running
                    ' need is divided down to 1; 2 takes the first single prime, ascending, whose
                    ' integer quotient with the need is at most 1. The smallest of the three is
                    ' used below.
                    For _primefactor = 0 To 2
                        Dim _modmaxnow As Double = _modorig1
                        Dim bfactor As UInteger() = {}
                        Dim NOptimize(array2.Length - 1) As BigInteger
                        Array.Sort(array2)
                        Array.Copy(array2, NOptimize, array2.Length)

                        If _primefactor < 2 Then
                            If _primefactor = 1 Then
                                Array.Sort(array2)
                                Array.Reverse(array2)
                            End If
                            For Each optimum In array2
                                ' CType to BigInteger makes this an integer division; a quotient
                                ' above 1 keeps the prime and continues, a quotient of exactly 1
                                ' keeps it and stops.
                                If CType(_modmaxnow, BigInteger) / optimum > 1 Then
                                    ReDim Preserve bfactor(bfactor.Length)
                                    bfactor(bfactor.Length - 1) = optimum
                                    _modmaxnow = Ceiling(_modmaxnow / CDbl(optimum))
                                    NOptimize = RemoveElementFromArray(NOptimize, optimum, GetType(BigInteger))

                                ElseIf CType(_modmaxnow, BigInteger) / optimum = 1 Then
                                    ReDim Preserve bfactor(bfactor.Length)
                                    bfactor(bfactor.Length - 1) = optimum
                                    _modmaxnow = Ceiling(_modmaxnow / CDbl(optimum))
                                    NOptimize = RemoveElementFromArray(NOptimize, optimum, GetType(BigInteger))
                                    Exit For
                                End If
                            Next

                            ' No usable prime leaves the starting value 1048576 for this strategy.
                            If bfactor.Length = 0 Then
                                _modulus_partial(_primefactor) = 1048576
                            Else
                                _modulus_partial(_primefactor) = 1

                                For Each bf In bfactor
                                    _modulus_partial(_primefactor) *= bf
                                Next
                                ' A product still below the original need is multiplied by the
                                ' smallest shared prime not yet used, or replaced by 1048576 when
                                ' none is left.
                                If _modulus_partial(_primefactor) < _modorig1 Then

                                    If NOptimize.Length = 0 Then
                                        _modulus_partial(_primefactor) = 1048576
                                    Else
                                        _modulus_partial(_primefactor) *= NOptimize.Min
                                    End If
                                End If
                            End If
                        Else
                            For Each optimum In array2
                                If CType(_modmaxnow, BigInteger) / optimum <= 1 Then
                                    _modulus_partial(_primefactor) = optimum
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                    ' If even the best candidate reaches the _r maximum, _r falls back to the
                    ' scaled reference over dpfd_set_var, rounded up.
                    If _modulus_partial.Min >= _rlim(ref, 1) Then
                        _r(ref) = Convert.ToUInt32(Ceiling(_ref(ref) * (_mnum / _mdenom) / dpfd_set_var(ref)))

                        Dim forr_part1 As Numerics.BigInteger() = Primes(_r(ref))

                        Dim forr_full As Numerics.BigInteger() = _dpfd_primes
                        Dim forr_full2 As Numerics.BigInteger() = _out_primes
                        forr_full = forr_full.Concat(Primes(_r(ref))).ToArray()
                        forr_full = cancel(forr_full, _in_primes)

                        forr_full2 = forr_full2.Concat(Primes(_r(ref))).ToArray()
                        forr_full2 = cancel(forr_full2, _in_primes)
                        ' forr_full is (scaled _sin * D_in * 2 * _k * _r) / (scaled reference *
                        ' N_in) and forr_full2 the same without 2 * _k, which equals _sin / _dpfd.
                        ' When the first is a whole number or the second lies less than 0.2 above
                        ' one, and the reduced target denominator exceeds 1, _r is recomputed so
                        ' _sin / _dpfd lands near that whole number plus 0.5.
                        If (forr_full(1) = 1 Or (CDbl(forr_full2(0)) / CDbl(forr_full2(1))) Mod 1 < 0.2) AndAlso _input_target_dpfd(1) > 1 Then
                            _r(ref) = Math.Round((_ref(ref) * _fec_in_n(ref)) / (_sin / (Math.Floor(CDbl(forr_full2(0)) / CDbl(forr_full2(1))) + 0.5) * _fec_in_d(ref)))
                        End If

                        If _r(ref) = 0 Then
                            _r(ref) = 1
                        End If
                        validate_dpfd_min(ref)
                    Else
                        ' Otherwise _r becomes the smallest candidate times the smallest factor
                        ' that keeps the PFD at or below dpfd_set_var. Example: 10 MHz, unit
                        ' scaling, candidate 3 and target 200 kHz give Ceiling(16.67) = 17, so _r
                        ' = 51 and _dpfd ≈ 196.08 kHz.
                        Dim modulus_actual As UInteger = Convert.ToUInt32(Ceiling((_ref(ref) * _fec_in_n(ref)) / (_modulus_partial.Min * dpfd_set_var(ref) * _fec_in_d(ref))))
                        If modulus_actual = 0 Then
                            modulus_actual += 1
                        End If
                        _r(ref) = _modulus_partial.Min * modulus_actual
                        ' If that puts the PFD under its minimum, the factor is rounded down
                        ' instead and _e_dpfd_set records the change.
                        If (_ref_double(ref) / _r(ref)) < _dpfdlim(0) Then
                            modulus_actual = Convert.ToUInt32(Math.Floor((_ref(ref) * _fec_in_n(ref)) / (_modulus_partial.Min * dpfd_set_var(ref) * _fec_in_d(ref))))
                            _e_dpfd_set(ref) = 1
                            If modulus_actual = 0 Then
                                modulus_actual += 1
                            End If
                            _r(ref) = _modulus_partial.Min * modulus_actual
                        End If
                    End If
                Else

                    ' Plain divider from dpfd_set_var, followed by the same half-integer
                    ' adjustment and minimum check.
                    _r(ref) = Convert.ToUInt32(Math.Ceiling((_ref(ref) * _fec_in_n(ref)) / (dpfd_set_var(ref) * _fec_in_d(ref))))
                    Dim forr_part2 As Numerics.BigInteger() = Primes(_r(ref))
                    Dim forr_full As Numerics.BigInteger() = _dpfd_primes
                    Dim forr_full2 As Numerics.BigInteger() = _out_primes
                    forr_full = forr_full.Concat(Primes(_r(ref))).ToArray()
                    forr_full = cancel(forr_full, _in_primes)

                    forr_full2 = forr_full2.Concat(Primes(_r(ref))).ToArray()
                    forr_full2 = cancel(forr_full2, _in_primes)
                    If (forr_full(1) = 1 Or (CDbl(forr_full2(0)) / CDbl(forr_full2(1))) Mod 1 < 0.2) AndAlso _input_target_dpfd(1) > 1 Then
                        _r(ref) = Math.Round((_ref(ref) * _fec_in_n(ref)) / ((_sin / (Math.Floor(CDbl(forr_full2(0)) / CDbl(forr_full2(1))) + 0.5)) * _fec_in_d(ref)))
                    End If

                    validate_dpfd_min(ref)
                End If
            Else
                ' When no PLL needs a larger modulus, _r is the scaled reference over
                ' dpfd_set_var, rounded up, then adjusted and checked as above.
                _r(ref) = Convert.ToUInt32(Math.Ceiling((_ref(ref) * _fec_in_n(ref)) / (dpfd_set_var(ref) * _fec_in_d(ref))))

                Dim forr_part1 As Numerics.BigInteger() = Primes(_r(ref))
                Dim forr_full As Numerics.BigInteger() = _dpfd_primes
                Dim forr_full2 As Numerics.BigInteger() = _out_primes

                forr_full = forr_full.Concat(Primes(_r(ref))).ToArray()
                forr_full = cancel(forr_full, _in_primes)
                forr_full2 = forr_full2.Concat(Primes(_r(ref))).ToArray()
                forr_full2 = cancel(forr_full2, _in_primes)

                If (forr_full(1) = 1 Or (CDbl(forr_full2(0)) / CDbl(forr_full2(1))) Mod 1 < 0.2) AndAlso _input_target_dpfd(1) > 1 Then
                    _r(ref) = Math.Round((_ref(ref) * _fec_in_n(ref)) / ((_sin / (Math.Floor(CDbl(forr_full2(0)) / CDbl(forr_full2(1))) + 0.5)) * _fec_in_d(ref)))
                End If
                validate_dpfd_min(ref)

            End If


            ' Final digital PFD, e.g. 10 MHz / 50 = 200 kHz.
            _dpfd(ref) = (_ref(ref) * _fec_in_n(ref)) / (_fec_in_d(ref) * _r(ref))


        Next
    End Sub

    ''' <summary>
    ''' For each reference and PLL, reduces (DPLL value * _p * _r * N_out * D_in) / (reference * _m
    ''' * _sclr_outa * N_in * D_out) to lowest terms and splits it into _n plus _frac / _mod.
    ''' Example: a reduced 1001 / 8 gives _n = 125, _frac = 1 and _mod = 8.
    ''' </summary>
    Public Sub solve_dpll(refs() As UShort, plls() As UShort)
        Dim _mfrac As Numerics.BigInteger()
        For Each ref In refs
            For Each pll In plls
                Dim _input_target As Double = 1
                _input_target = _dpllstr(pll)
                Dim _m_num As Numerics.BigInteger = 1
                Dim _m_den As Numerics.BigInteger
                _mfrac = integerize(ref, pll)
                Dim _in_primes As Numerics.BigInteger() = Primes(_mfrac(0))
                _in_primes = _in_primes.Concat(Primes(_m(pll))).ToArray()
                Dim _out_primes_m_div As BigInteger = _sclr_outa(pll)
                _in_primes = _in_primes.Concat(Primes(_out_primes_m_div)).ToArray()
                Dim _out_primes_N_Dm_Div(0 To 1) As Numerics.BigInteger
                _out_primes_N_Dm_Div(0) = Convert.ToInt64(_fec_in_n(ref))
                _out_primes_N_Dm_Div(1) = Convert.ToInt64(_fec_out_d(pll))
                _in_primes = _in_primes.Concat(Primes(_out_primes_N_Dm_Div(0))).ToArray()
                _in_primes = _in_primes.Concat(Primes(_out_primes_N_Dm_Div(1))).ToArray()
                Dim _out_primes_dpfd_div As Numerics.BigInteger() = Primes(_mfrac(1))
                _out_primes_dpfd_div = _out_primes_dpfd_div.Concat(Primes(_p(pll))).ToArray()
                _out_primes_dpfd_div = _out_primes_dpfd_div.Concat(Primes(_r(ref))).ToArray()
                Dim _out_primes_N_Dm_Div_2(0 To 1) As Numerics.BigInteger
                _out_primes_N_Dm_Div_2(0) = Convert.ToInt64(_fec_out_n(pll))
                _out_primes_N_Dm_Div_2(1) = Convert.ToInt64(_fec_in_d(ref))
                _out_primes_dpfd_div = _out_primes_dpfd_div.Concat(Primes(_out_primes_N_Dm_Div_2(0))).ToArray()
                _out_primes_dpfd_div = _out_primes_dpfd_div.Concat(Primes(_out_primes_N_Dm_Div_2(1))).ToArray()
                _mfrac = cancel(_out_primes_dpfd_div, _in_primes)
                Dim _mnum2 As Numerics.BigInteger = _mfrac(0)
                Dim _mdenom2 As Numerics.BigInteger = _mfrac(1)

                _m_den = _mdenom2
                Dim R As Double = _m_den
                ' DivRem returns the quotient and places the remainder in _m_num, which then
                ' serves as the fraction numerator.
                Dim _nnow As UInteger = Math.Round(CDbl(BigInteger.DivRem(_mnum2, _mdenom2, _m_num)))
                Dim _Fnow1 As Double = CDbl(_m_num) / R
                Dim _Fnow As UInteger
                Dim _modnow As Double
                ' An integer part above the _nlim maximum sets _error_dpll and leaves the previous
                ' _n in place.
                If _nnow > _nlim(1) Then
                    _error_dpll(ref, pll) = 1
                Else
                    _error_dpll(ref, pll) = 0
                    _n(ref, pll) = _nnow
                End If
                ' A denominator above the modulus maximum cannot be stored exactly, so the modulus
                ' becomes that maximum and the numerator is scaled to the nearest matching value,
                ' making the fraction approximate.
                If _m_den > _modlim(1) Then
                    _modnow = _modlim(1)
                    _Fnow = Math.Round(_Fnow1 * _modnow)
                    _mod(ref, pll) = Math.Round(_modnow)
                    _frac(ref, pll) = _Fnow
                Else
                    _Fnow = _m_num
                    _frac(ref, pll) = _m_num
                    _mod(ref, pll) = _m_den
                End If

            Next
        Next
    End Sub

    ''' <summary>
    ''' Collects the enabled references and PLLs, solves the system stage while retrying with a
    ''' slightly lower PFD target as long as the system VCO is out of range, then solves the analog
    ''' stages and each reference's digital stage with only the PLLs enabled for it.
    ''' </summary>
    Public Sub wizard()
        initialize_targetvalues()
        Dim _plllist_used() As UShort = {}
        Dim _reflist_used() As UShort = {}
        Dim _pll0list() As UShort = {}
        Dim _pll1list() As UShort = {}
        Dim _pll2list() As UShort = {}
        Dim _pll3list() As UShort = {}
        Dim _pllArray() As Array = {_pll0list, _pll1list, _pll2list, _pll3list}
        For i = 0 To 3 Step 1
            If _enabled_ref(i) = True Then
                ReDim Preserve _reflist_used(_reflist_used.Length)
                _reflist_used(_reflist_used.Length - 1) = i
                ' Upper bound on R that keeps ref·N_in/(D_in·R) at or above the DPLL PFD minimum;
                ' e.g. 10 MHz gives 5000.
                _rlim(i, 1) = Math.Floor(_ref_double(i) / _dpfdlim(0))
                For n = 0 To 1
                    ' ReDim Preserve below makes a new array, so the list is written back to
                    ' _pllArray(i) after each slot.
                    Dim _pllist_temp_u() As UShort = _pllArray(i)
                    If _enabled_pll(i, n) = True Then
                        Dim _pll = n
                        ReDim Preserve _pllist_temp_u(_pllist_temp_u.Length)
                        _pllist_temp_u(_pllist_temp_u.Length - 1) = _pll
                        ' CUShort makes the boxed value match the element type; Array.IndexOf
                        ' compares with Equals, which does not match an Integer against a UShort.
                        If Array.IndexOf(_plllist_used, CUShort(_pll)) < 0 Then
                            ReDim Preserve _plllist_used(_plllist_used.Length)
                            _plllist_used(_plllist_used.Length - 1) = _pll
                        End If

                    End If
                    _pllArray(i) = _pllist_temp_u
                Next
            End If
        Next

        solve_spfd()
        solve_sk()
        ' Each retry sets the target just under the current _spfd; the loop stops once _spfd is no
        ' longer above _sin / 8.
        Do While _e_sys_vco And _spfd > _sin / 8
            spfd_set = 0.9999 * _spfd
            solve_spfd()
            solve_sk()
        Loop
        ' The first pass may rewrite apfd_set, which the second pass then uses.
        solve_apll(_plllist_used)
        solve_apll(_plllist_used)
        ' solve_sdmholes ends by solving all used PLLs again, so solve_ftw sees the final _apfd
        ' values.
        solve_sdmholes(_plllist_used)
        solve_ftw(_plllist_used)
        For Each ref In _reflist_used
            ' This local array shadows the _ref field inside the loop and only carries the single
            ' reference to the solvers.
            Dim _ref(0) As UShort
            _ref(0) = ref
            Dim _pllArray_temp() As UShort = _pllArray(ref)
            solve_dpfd(_ref, _pllArray_temp)
            solve_dpll(_ref, _pllArray_temp)
        Next
    End Sub

End Class
