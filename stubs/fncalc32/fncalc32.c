/*
 * fncalc32.c - STAND-IN for the native library FNCALC32.DLL.
 *
 * This is NOT the original FNCALC32.DLL. It is a replacement written from its callers only: the
 * `Declare ... Lib "FNCALC32.DLL"` statements in src/Prototypes.vb (which bind these exported names)
 * and the VB code that calls them, as summarised in docs/FNCALC32-spec.md. Every routine computes
 * its answer from its inputs with plain textbook methods (Peng-Robinson / SRK, Rachford-Rice,
 * Chung, Letsou-Stiel, Chen / Round, Fanno flow, ...); none of it reproduces the original code.
 *
 * Build (Linux x86-64, loaded by Mono, default C calling convention):
 *   gcc -shared -fPIC -O2 -Wall -o FNCALC32.DLL fncalc32.c -lm
 *
 * Units at the boundary (spec 0.3): kPa and K in the property routines, bar in the pipe routines,
 * kJ/kmol, kJ/(kmol K), m3/kmol, cP, W/(m K), dyn/cm, kg/h, inches in tPipeDataSimple.
 * -32767 means "unknown" on input and "cannot be computed" on output. No routine returns NaN.
 *
 * Routines the spec (section 9 G) lists as never called are left out: ExtFormat, MolWeight,
 * GetKijHardWired, EstimateKij, PressureDrop, FastSonicVelocity, Mandhane; Grashof and Prandtl
 * have no call site either.
 */
#include <math.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

/* ------------------------------------------------------------------ structures (spec 1 and 11) */
#pragma pack(push, 1)
typedef struct { double Temp, Enth, Entr, Vapf; } tPhysPropTol;
typedef struct { int32_t equation, Variable; double value; } tLinearEquationEntry;
#pragma pack(pop)
typedef struct {
    int32_t Id, ItemType;
    double MolWt, StdDensity, Nbp, Watson, pc, Tc, Vc, Vchar, Omega, OmegaSrk,
           h0, h1, h2, h3, h4, h5, S, Visc0, Visc1;
} tCompData;
typedef struct { double MolWt, density, Viscosity, cp, SurfTen; } tPhaseProps;
typedef struct { double RefPres, VapourFrac; tPhaseProps Feed, Vapour, Liquid; } tPipeProps;
typedef struct {
    double Length, Diameter, Elevation, Ka, Kb, Rough, FittingRough, LengthMultipler;
} tPipeDataSimple;
typedef struct {
    double Pressure, dpA, dpF, DpG, Holdup, FittingsLength, Reynolds, FrictionFactor,
           Velocity0, Velocity1;
    int32_t Regime;
} tPipeResultsSimple;

_Static_assert(sizeof(tPhysPropTol) == 32, "tPhysPropTol must be 32 bytes");
_Static_assert(sizeof(tLinearEquationEntry) == 16, "tLinearEquationEntry must be 16 bytes");
_Static_assert(sizeof(tCompData) == 160, "tCompData must be 160 bytes");
_Static_assert(sizeof(tPhaseProps) == 40, "tPhaseProps must be 40 bytes");
_Static_assert(sizeof(tPipeProps) == 136, "tPipeProps must be 136 bytes");
_Static_assert(sizeof(tPipeDataSimple) == 64, "tPipeDataSimple must be 64 bytes");
_Static_assert(sizeof(tPipeResultsSimple) == 88, "tPipeResultsSimple must be 88 bytes");

#define EXPORT __attribute__((visibility("default")))
#define UNK   (-32767.0)          /* the "unknown" sentinel */
#define RG    8.314               /* kJ/(kmol K) = kPa m3/(kmol K) */
#define PATM  101.325             /* kPa */
#define GRAV  9.80665             /* m/s2 */
#define PI_   3.14159265358979323846
#define MAXNC 200                 /* largest component count OpenProps accepts */
#define TMIN  40.0                /* temperature search range of the flashes, K */
#define TMAX  3000.0
#define TC0   273.16              /* the C <-> K offset modPhysProp uses (TS of NewTwoPhaseDp) */
#define TRACE(db, ...) do { if (db) fprintf(stderr, "FNCALC32: " __VA_ARGS__); } while (0)

static int known(double v) { return isfinite(v) && v != UNK; }
static int pos(double v) { return known(v) && v > 0; }
static double clampd(double v, double lo, double hi) { return v < lo ? lo : v > hi ? hi : v; }

EXPORT int ViscParam(int tY, double Mw, double Tc, double pc, double Vc, double Vchar, double w,
                     double Wsrk, double Nbp, double sd, double *VA, double *Vb);

/* ============================================================ component state (spec 2.1, 2.2) */
/* e = 0 is Peng-Robinson, e = 1 is SRK. ac, b: critical a and co-volume; m: the alpha slope. */
typedef struct { tCompData d; double ac[2], b[2], m[2]; } comp_t;
static comp_t *CP = NULL;
static double *KIJ[2] = { NULL, NULL };   /* [0] = PR kij (kp), [1] = SRK kij (ks), nc x nc */
static int NC = 0;

static const double OMA[2] = { 0.45723553, 0.42748024 }, OMB[2] = { 0.07779607, 0.08664035 };
static const double D1[2] = { 2.41421356237309505, 1.0 }, D2[2] = { -0.41421356237309505, 0.0 };

EXPORT void CloseProps(void)
{
    free(CP); free(KIJ[0]); free(KIJ[1]);
    CP = NULL; KIJ[0] = KIJ[1] = NULL; NC = 0;
}

/* Replaces fields the user never estimated (-32767) by rough textbook estimates, so that nothing
   downstream divides by the sentinel. */
static void fix_comp(tCompData *d)
{
    double *h[6] = { &d->h0, &d->h1, &d->h2, &d->h3, &d->h4, &d->h5 }, a, b;
    int k, any = 0;
    if (!pos(d->MolWt)) d->MolWt = 100.0;
    if (!pos(d->Tc)) d->Tc = pos(d->Nbp) ? 1.5 * d->Nbp : 500.0;      /* Guldberg: Tb ~ 2/3 Tc */
    if (!pos(d->Nbp) || d->Nbp >= d->Tc) d->Nbp = d->Tc / 1.5;
    if (!pos(d->pc)) d->pc = 3000.0;
    if (!known(d->Omega))                                              /* Edmister */
        d->Omega = 3.0 / 7.0 * log10(d->pc / PATM) / (d->Tc / d->Nbp - 1.0) - 1.0;
    if (!known(d->OmegaSrk)) d->OmegaSrk = d->Omega;
    if (!pos(d->Vc)) d->Vc = (0.291 - 0.08 * d->Omega) * RG * d->Tc / d->pc;
    if (!pos(d->Vchar)) d->Vchar = d->Vc;
    for (k = 0; k < 6; k++) {
        if (!known(*h[k])) *h[k] = 0.0;
        if (k && *h[k] != 0.0) any = 1;
    }
    if (!any) d->h1 = 4.0 * RG;                                        /* no Cp data: Cp = 4R */
    if (!known(d->Visc0) || !pos(d->Visc1)) {
        if (ViscParam(0, d->MolWt, d->Tc, d->pc / 100.0, d->Vc, d->Vchar, d->Omega, d->OmegaSrk,
                      d->Nbp, d->StdDensity, &a, &b) == 0) { d->Visc0 = a; d->Visc1 = b; }
        else { d->Visc0 = 0.0; d->Visc1 = d->Nbp; }                    /* flat 1 cP */
    }
}

static double kavg(const double *k, int n, int i, int j)
{
    double a, b;
    if (!k || i == j) return 0.0;
    a = k[i * n + j]; b = k[j * n + i];
    a = known(a) && fabs(a) < 1.0 ? a : 0.0;
    b = known(b) && fabs(b) < 1.0 ? b : 0.0;
    return 0.5 * (a + b);                          /* kij and kji averaged (spec 2.1) */
}

EXPORT void OpenProps(int nc, const tCompData *CD, const double *kp, const double *ks)
{
    int i, j, e;
    CloseProps();                                  /* a second call replaces the old state */
    if (nc <= 0 || nc > MAXNC || !CD) return;
    CP = calloc(nc, sizeof *CP);
    KIJ[0] = calloc((size_t)nc * nc, sizeof(double));
    KIJ[1] = calloc((size_t)nc * nc, sizeof(double));
    if (!CP || !KIJ[0] || !KIJ[1]) { CloseProps(); return; }
    for (i = 0; i < nc; i++) {
        comp_t *c = &CP[i];
        double w;
        c->d = CD[i];
        fix_comp(&c->d);
        w = c->d.Omega;
        c->m[0] = 0.37464 + 1.54226 * w - 0.26992 * w * w;
        c->m[1] = 0.480 + 1.574 * w - 0.176 * w * w;
        for (e = 0; e < 2; e++) {
            c->ac[e] = OMA[e] * RG * RG * c->d.Tc * c->d.Tc / c->d.pc;
            c->b[e] = OMB[e] * RG * c->d.Tc / c->d.pc;
        }
    }
    for (i = 0; i < nc; i++)
        for (j = 0; j < nc; j++) {
            KIJ[0][i * nc + j] = kavg(kp, nc, i, j);
            KIJ[1][i * nc + j] = kavg(ks, nc, i, j);
        }
    NC = nc;
}

/* Loads nc mole fractions, drops negative or unknown entries and normalises (spec 2.3 Cf). */
static int load_z(const double *Cf, double *z)
{
    double s = 0.0;
    int i;
    if (NC <= 0 || !Cf) return 0;
    for (i = 0; i < NC; i++) { z[i] = known(Cf[i]) && Cf[i] > 0 ? Cf[i] : 0.0; s += z[i]; }
    if (!(s > 0)) return 0;
    for (i = 0; i < NC; i++) z[i] /= s;
    return 1;
}

static double mw_of(const double *x)
{
    double m = 0.0;
    int i;
    for (i = 0; i < NC; i++) m += x[i] * CP[i].d.MolWt;
    return m;
}

/* ====================================================== ideal gas (spec 4.2) and cubic EOS */
/* H = h0 + h1 T + ... + h5 T^5 [kJ/kmol]; Cp its derivative; S the T part of integral Cp/T dT. */
static double hig_i(const tCompData *d, double T)
{ return d->h0 + T * (d->h1 + T * (d->h2 + T * (d->h3 + T * (d->h4 + T * d->h5)))); }
static double cpig_i(const tCompData *d, double T)
{ return d->h1 + T * (2 * d->h2 + T * (3 * d->h3 + T * (4 * d->h4 + T * 5 * d->h5))); }
static double sig_i(const tCompData *d, double T)
{ return d->h1 * log(T) + T * (2 * d->h2 + T * (1.5 * d->h3 + T * (4.0 / 3 * d->h4 + T * 1.25 * d->h5))); }

static double cpig(const double *x, double T)
{
    double c = 0.0;
    int i;
    for (i = 0; i < NC; i++) if (x[i] > 0) c += x[i] * cpig_i(&CP[i].d, T);
    return c;
}

/* Mixture a, b and da/dT with a_ij = sqrt(a_i a_j)(1 - kij); sa[i] = sum_j x_j a_ij. */
typedef struct { int e; double a, b, dadT, A, B; double sa[MAXNC]; } mix_t;

static void eos_mix(int e, double T, double P, const double *x, mix_t *m)
{
    double s[MAXNC], ds[MAXNC];
    int i, j;
    m->e = e; m->a = m->b = m->dadT = 0.0;
    for (i = 0; i < NC; i++) {
        const comp_t *c = &CP[i];
        double sq = sqrt(T / c->d.Tc), al = 1.0 + c->m[e] * (1.0 - sq), r = sqrt(c->ac[e]);
        if (al < 0.01) { s[i] = 0.01 * r; ds[i] = 0.0; }
        else { s[i] = r * al; ds[i] = -r * c->m[e] * sq / (2.0 * T); }
        m->b += x[i] * c->b[e];
    }
    for (i = 0; i < NC; i++) {
        double sa = 0.0, dsa = 0.0;
        for (j = 0; j < NC; j++) {
            double k;
            if (x[j] == 0.0) continue;
            k = 1.0 - KIJ[e][i * NC + j];
            sa += x[j] * k * s[j];
            dsa += x[j] * k * ds[j];
        }
        m->sa[i] = s[i] * sa;
        if (x[i] != 0.0) { m->a += x[i] * m->sa[i]; m->dadT += x[i] * (ds[i] * sa + s[i] * dsa); }
    }
    m->A = m->a * P / (RG * RG * T * T);
    m->B = m->b * P / (RG * T);
}

/* Compressibility root of the generic cubic; vap != 0 takes the largest root, else the smallest
   above B. */
static double eos_Z(int e, double A, double B, int vap)
{
    double u = D1[e] + D2[e], w = D1[e] * D2[e];
    double c2 = -(1.0 + B - u * B), c1 = A + w * B * B - u * B - u * B * B;
    double c0 = -(A * B + w * B * B + w * B * B * B);
    double p = c1 - c2 * c2 / 3.0, q = 2.0 * c2 * c2 * c2 / 27.0 - c2 * c1 / 3.0 + c0;
    double disc = q * q / 4.0 + p * p * p / 27.0, z[3], best = 0.0;
    int n, k, found = 0;
    if (disc > 0 || p > -1e-14) {
        double sd = sqrt(fmax(disc, 0.0));
        z[0] = cbrt(-q / 2.0 + sd) + cbrt(-q / 2.0 - sd) - c2 / 3.0; n = 1;
    } else {
        double r = 2.0 * sqrt(-p / 3.0), th = acos(clampd(3.0 * q / (p * r), -1.0, 1.0)) / 3.0;
        for (k = 0; k < 3; k++) z[k] = r * cos(th - 2.0 * PI_ * k / 3.0) - c2 / 3.0;
        n = 3;
    }
    for (k = 0; k < n; k++)
        if (z[k] > B && (!found || (vap ? z[k] > best : z[k] < best))) { best = z[k]; found = 1; }
    if (!found) best = B * (1.0 + 1e-9) + 1e-12;
    for (k = 0; k < 3; k++) {                        /* Newton polish */
        double f = ((best + c2) * best + c1) * best + c0, df = (3.0 * best + 2.0 * c2) * best + c1, nz;
        if (df == 0.0) break;
        nz = best - f / df;
        if (nz > B && fabs(nz - best) < 1e-3 * best) best = nz;
    }
    return best;
}

static void eos_lnphi(const mix_t *m, double Z, double *lp)
{
    int e = m->e, i;
    double L = log((Z + D1[e] * m->B) / (Z + D2[e] * m->B)), lzb = log(Z - m->B);
    double q = m->A / (m->B * (D1[e] - D2[e]));
    for (i = 0; i < NC; i++) {
        double bi = CP[i].b[e] / m->b;
        lp[i] = bi * (Z - 1.0) - lzb - q * (2.0 * m->sa[i] / m->a - bi) * L;
    }
}

/* Enthalpy and entropy departures from the ideal gas at the same T and P. */
static void eos_dep(const mix_t *m, double T, double Z, double *hd, double *sd)
{
    int e = m->e;
    double L = log((Z + D1[e] * m->B) / (Z + D2[e] * m->B)), k = L / (m->b * (D1[e] - D2[e]));
    *hd = RG * T * (Z - 1.0) + (T * m->dadT - m->a) * k;
    *sd = RG * log(Z - m->B) + m->dadT * k;
}

/* Volume EOS: SRK for pp = 2 (and for pp = 0 with EN = 2), else PR. Departure EOS: none for a
   vapour with EN = 0 (ideal gas); the flash EOS for a liquid with EN = 0; SRK for EN = 2; PR for
   EN = 1 and for EN = 3 (Lee-Kesler is not implemented; PR stands in). */
static int vol_eos(int pp, int EN) { return (pp == 2 || (pp == 0 && EN == 2)) ? 1 : 0; }
static int dep_eos(int pp, int EN, int vap) { return EN == 0 ? (vap ? -1 : vol_eos(pp, EN)) : EN == 2 ? 1 : 0; }

static double hdep(int e, double T, double P, const double *x, int vap, double *sd, double *Z)
{
    mix_t m;
    double z, h, s;
    eos_mix(e, T, P, x, &m);
    z = eos_Z(e, m.A, m.B, vap);
    eos_dep(&m, T, z, &h, &s);
    if (sd) *sd = s;
    if (Z) *Z = z;
    return h;
}

typedef struct { double H, S, Cp, V, Mw; } prop_t;

/* One phase of composition x: H, S (ideal-gas polynomial + mixing + departure), Cp (ideal +
   numerical d(departure)/dT), molar volume from the EOS root, molar mass. */
static void phase_props(int pp, int EN, double T, double P, const double *x, int vap, int wantcp, prop_t *o)
{
    int ev = vol_eos(pp, EN), eh = dep_eos(pp, EN, vap), i;
    double Z, sd = 0.0, hd = 0.0;
    o->H = o->S = o->Cp = o->Mw = 0.0;
    for (i = 0; i < NC; i++) {
        const tCompData *d = &CP[i].d;
        if (!(x[i] > 0)) continue;
        o->H += x[i] * hig_i(d, T);
        o->S += x[i] * (sig_i(d, T) - RG * log(x[i]));
        o->Cp += x[i] * cpig_i(d, T);
        o->Mw += x[i] * d->MolWt;
    }
    o->S -= RG * log(P / PATM);
    if (eh == ev) hd = hdep(ev, T, P, x, vap, &sd, &Z);
    else {
        (void)hdep(ev, T, P, x, vap, NULL, &Z);
        if (eh >= 0) hd = hdep(eh, T, P, x, vap, &sd, NULL);
    }
    o->V = Z * RG * T / P;
    if (eh >= 0) {
        o->H += hd; o->S += sd;
        if (wantcp) {
            double dT = 1e-3 * T;
            o->Cp += (hdep(eh, T + dT, P, x, vap, NULL, NULL) - hdep(eh, T - dT, P, x, vap, NULL, NULL)) / (2 * dT);
        }
    }
}

/* ================================================================ flash (spec 2.3) */
/* Equilibrium state: beta = molar vapour fraction, y vapour and x liquid mole fractions. */
typedef struct { double T, P, beta; double x[MAXNC], y[MAXNC]; } st_t;

static void st_tot(int pp, int EN, const st_t *s, double *H, double *S, double *V)
{
    prop_t p;
    *H = *S = *V = 0.0;
    if (s->beta > 0) {
        phase_props(pp, EN, s->T, s->P, s->y, 1, 0, &p);
        *H += s->beta * p.H; *S += s->beta * p.S; *V += s->beta * p.V;
    }
    if (s->beta < 1) {
        phase_props(pp, EN, s->T, s->P, s->x, 0, 0, &p);
        *H += (1 - s->beta) * p.H; *S += (1 - s->beta) * p.S; *V += (1 - s->beta) * p.V;
    }
}

static double wilsonK(int i, double T, double P)
{
    const tCompData *d = &CP[i].d;
    return d->pc / P * exp(clampd(5.373 * (1.0 + d->Omega) * (1.0 - d->Tc / T), -200.0, 50.0));
}

/* Lee-Kesler vapour pressure, kPa (the K = Psat/P model of pp = 3). */
static double psatLK(int i, double T)
{
    const tCompData *d = &CP[i].d;
    double tr = T / d->Tc, t6 = pow(tr, 6), lt = log(tr);
    double f0 = 5.92714 - 6.09648 / tr - 1.28862 * lt + 0.169347 * t6;
    double f1 = 15.2518 - 15.6875 / tr - 13.4721 * lt + 0.43577 * t6;
    return d->pc * exp(clampd(f0 + d->Omega * f1, -200.0, 50.0));
}

static double kmodel(int pp, int i, double T, double P)
{ return pp == 3 ? psatLK(i, T) / P : wilsonK(i, T, P); }

/* Rachford-Rice vapour fraction, clamped to [0, 1] (Newton with a bisection safeguard). */
static double rr_beta(const double *z, const double *K)
{
    double g0 = 0.0, g1 = 0.0, b = 0.5, lo = 0.0, hi = 1.0;
    int i, it;
    for (i = 0; i < NC; i++)
        if (z[i] > 0) { g0 += z[i] * (K[i] - 1.0); g1 += z[i] * (1.0 - 1.0 / K[i]); }
    if (g0 <= 0) return 0.0;
    if (g1 >= 0) return 1.0;
    for (it = 0; it < 100; it++) {
        double g = 0.0, dg = 0.0, nb;
        for (i = 0; i < NC; i++)
            if (z[i] > 0) {
                double t = (K[i] - 1.0) / (1.0 + b * (K[i] - 1.0));
                g += z[i] * t; dg -= z[i] * t * t;
            }
        if (g > 0) lo = b; else hi = b;
        nb = dg < 0 ? b - g / dg : 0.5 * (lo + hi);
        if (!(nb > lo && nb < hi)) nb = 0.5 * (lo + hi);
        if (fabs(nb - b) < 1e-15) { b = nb; break; }
        b = nb;
    }
    return b;
}

/* sum z (K-1)/(1+beta(K-1)): zero on the equilibrium at vapour fraction beta. */
static double rr_g(const double *z, const double *K, double b)
{
    double g = 0.0;
    int i;
    for (i = 0; i < NC; i++) if (z[i] > 0) g += z[i] * (K[i] - 1.0) / (1.0 + b * (K[i] - 1.0));
    return g;
}

static void split(const double *z, const double *K, double b, double *x, double *y)
{
    double sx = 0.0, sy = 0.0;
    int i;
    for (i = 0; i < NC; i++) {
        x[i] = z[i] / (1.0 + b * (K[i] - 1.0)); y[i] = K[i] * x[i];
        sx += x[i]; sy += y[i];
    }
    for (i = 0; i < NC; i++) { x[i] /= sx; y[i] /= sy; }
}

/* One successive-substitution step K = phiL(x)/phiV(y). Returns the largest change of ln K and
   flags the trivial solution (the same root for both phases and all ln K ~ 0; a pure component
   at saturation has K = 1 but distinct roots). */
static double ss_step(int e, double T, double P, const double *z, const double *x, const double *y,
                      double *K, int *triv)
{
    mix_t m;
    double lpl[MAXNC], lpv[MAXNC], err = 0.0, zl, zv;
    int i;
    eos_mix(e, T, P, x, &m); zl = eos_Z(e, m.A, m.B, 0); eos_lnphi(&m, zl, lpl);
    eos_mix(e, T, P, y, &m); zv = eos_Z(e, m.A, m.B, 1); eos_lnphi(&m, zv, lpv);
    *triv = fabs(zl - zv) < 1e-4 * zv;
    for (i = 0; i < NC; i++) {
        double lk = clampd(lpl[i] - lpv[i], -200.0, 50.0);
        if (z[i] > 0) {
            err = fmax(err, fabs(lk - log(K[i])));
            if (fabs(lk) > 1e-4) *triv = 0;
        }
        K[i] = exp(lk);
    }
    return err;
}

/* PT flash. pp = 0: vapour only. pp = 3: Raoult K = Psat/P. pp = 1, 2: phi-phi with PR or SRK,
   Wilson start, successive substitution; with beta clamped at 0 or 1 the same iteration is the
   stability test of the trial phase. The trivial solution is classed by Kay's pseudo-critical T. */
static void flash_pt(int pp, double T, double P, const double *z, st_t *s)
{
    double K[MAXNC];
    int i, it, triv = 0, e = (pp == 2);
    s->T = T; s->P = P;
    if (pp == 0) {
        s->beta = 1.0;
        for (i = 0; i < NC; i++) { s->y[i] = z[i]; s->x[i] = 0.0; }
        return;
    }
    for (i = 0; i < NC; i++) K[i] = kmodel(pp, i, T, P);
    if (pp != 3)
        for (it = 0; it < 500; it++) {
            split(z, K, rr_beta(z, K), s->x, s->y);
            if (ss_step(e, T, P, z, s->x, s->y, K, &triv) < 1e-10 || triv) break;
        }
    if (triv) {
        double tpc = 0.0;
        for (i = 0; i < NC; i++) tpc += z[i] * CP[i].d.Tc;
        s->beta = T >= tpc ? 1.0 : 0.0;
    } else s->beta = rr_beta(z, K);
    split(z, K, s->beta, s->x, s->y);
}

/* --------------------------------------------------------------- 1-D root finder */
typedef double (*fn1)(double, void *, int *);

/* Root of an increasing function: steps from x0 (first step from the slope estimate, then
   doubling) to a sign change inside [xlo, xhi], then narrows it by regula falsi (Illinois) with a
   bisection safeguard. f may flag a point as bad (no answer there): a bad start is replaced by
   the nearest good point around it, a bad step is halved. *xr is the last point evaluated;
   [*pa, *pb] the final bracket. */
static int root_inc(fn1 f, void *c, double x0, double slope, double dxmin, double xlo, double xhi,
                    double xtol, double ftol, double *xr, double *pa, double *pb)
{
    int bad = 1, k, side = 0, bis = 0, nbad = 0;
    double a = clampd(x0, xlo, xhi), fa = 0.0, b, fb, x, fx, dx = dxmin, w;
    for (k = 0; k < 40 && bad; k++) {
        bad = 0;
        a = clampd(x0 + (k & 1 ? dx : -dx) * (k > 0), xlo, xhi);
        fa = f(a, c, &bad);
        if (k & 1) dx *= 1.5;
    }
    if (bad) return 0;
    *xr = *pa = *pb = a;
    if (fabs(fa) <= ftol) return 1;
    dx = slope > 0 ? fmax(dxmin, 1.2 * fabs(fa) / slope) : dxmin;
    for (k = 0;; k++) {
        b = clampd(fa < 0 ? a + dx : a - dx, xlo, xhi);
        bad = 0;
        fb = f(b, c, &bad);
        if (bad) {
            if (++nbad > 40) return 0;
            dx *= 0.5;
            continue;
        }
        *xr = *pa = *pb = b;
        if (fabs(fb) <= ftol) return 1;
        if ((fa < 0) != (fb < 0)) break;
        if (b == xlo || b == xhi || k > 120) return 0;
        a = b; fa = fb; dx *= 2.0;
    }
    w = fabs(b - a);
    for (k = 0; k < 300; k++) {
        x = bis ? 0.5 * (a + b) : b - fb * (b - a) / (fb - fa);
        if (!(x > fmin(a, b) && x < fmax(a, b))) x = 0.5 * (a + b);
        fx = f(x, c, &bad);
        if (bad) return 0;
        if ((fx < 0) == (fb < 0)) { b = x; fb = fx; if (side == -1) fa *= 0.5; side = -1; }
        else { a = x; fa = fx; if (side == 1) fb *= 0.5; side = 1; }
        if (fabs(fx) <= ftol || fabs(b - a) <= xtol) break;
        if (k % 3 == 2) { bis = fabs(b - a) > 0.5 * w; w = fabs(b - a); } else bis = 0;
    }
    *xr = x; *pa = a; *pb = b;
    return 1;
}

/* ------------------------------------------------- PH and PS: temperature from H or S at P */
typedef struct { int pp, EN, isS; double P, spec; const double *z; st_t s; } tctx;

static double fT(double T, void *v, int *bad)
{
    tctx *c = v;
    double H, S, V;
    (void)bad;
    flash_pt(c->pp, T, c->P, c->z, &c->s);
    st_tot(c->pp, c->EN, &c->s, &H, &S, &V);
    return (c->isS ? S : H) - c->spec;
}

/* Ideal-gas temperature for the spec (Newton), used as the starting point. */
static double ig_T(const double *z, double P, double spec, int isS)
{
    double T = 300.0, f, d;
    int it, i;
    for (it = 0; it < 50; it++) {
        f = 0.0;
        for (i = 0; i < NC; i++) if (z[i] > 0) f += z[i] * (isS ? sig_i(&CP[i].d, T) - RG * log(z[i]) : hig_i(&CP[i].d, T));
        if (isS) f -= RG * log(P / PATM);
        d = cpig(z, T) / (isS ? T : 1.0);
        if (!(d > 1e-9)) break;
        T = clampd(T - (f - spec) / d, TMIN, TMAX);
    }
    return T;
}

/* Finds T with H(T, P) = spec (isS = 0) or S(T, P) = spec (isS = 1). Where H or S jumps (a pure
   component boils at one temperature) the result is the saturated liquid + vapour mixture whose
   vapour fraction meets the spec. */
static int solve_T(int pp, int EN, double P, const double *z, double spec, int isS, double Tg,
                   double xtol, double ftol, st_t *s)
{
    tctx c;
    double T, a, b, slope, H, S, V, r;
    c.pp = pp; c.EN = EN; c.isS = isS; c.P = P; c.spec = spec; c.z = z;
    if (!(known(Tg) && Tg > TMIN && Tg < TMAX)) Tg = clampd(ig_T(z, P, spec, isS), 100.0, 2000.0);
    slope = cpig(z, Tg) / (isS ? Tg : 1.0);
    if (!root_inc(fT, &c, Tg, slope, fmax(100.0 * xtol, 1e-6 * Tg), TMIN, TMAX, xtol, ftol, &T, &a, &b))
        return 0;
    *s = c.s;                                      /* the state at T, the last point evaluated */
    st_tot(pp, EN, s, &H, &S, &V);
    r = (isS ? S : H) - spec;
    if (fabs(r) > ftol && fabs(b - a) <= 2 * xtol) {
        st_t *lo = malloc(sizeof *lo);
        if (lo) {
            double vl, vh;
            flash_pt(pp, fmin(a, b), P, z, lo);
            flash_pt(pp, fmax(a, b), P, z, s);
            st_tot(pp, EN, lo, &H, &S, &V); vl = isS ? S : H;
            st_tot(pp, EN, s, &H, &S, &V); vh = isS ? S : H;
            if (lo->beta <= 0 && s->beta >= 1 && vh > vl) {
                memcpy(s->x, lo->x, sizeof s->x);
                s->beta = clampd((spec - vl) / (vh - vl), 0.0, 1.0);
                s->T = 0.5 * (a + b);
            }
            free(lo);
        }
    }
    return 1;
}

/* ----------------------------------------- PV and TV: T (or P) at a given vapour fraction */
/* K holds the K-values of the last good point (the warm start), ngood whether there is one. */
typedef struct { int pp, isP, ngood; double T, P, beta; const double *z; double K[MAXNC]; } vctx;

/* Equilibrium at fixed vapour fraction beta by successive substitution; bad when it collapses to
   the trivial solution (single phase there). */
static double fV(double u, void *v, int *bad)
{
    vctx *c = v;
    double x[MAXNC], y[MAXNC], K[MAXNC], g;
    int i, it, triv = 0;
    if (c->isP) c->P = exp(u); else c->T = u;
    for (i = 0; i < NC; i++) K[i] = c->pp == 3 || !c->ngood ? kmodel(c->pp, i, c->T, c->P) : c->K[i];
    if (c->pp != 3) {
        for (it = 0; it < 200; it++) {
            split(c->z, K, c->beta, x, y);
            if (ss_step(c->pp == 2, c->T, c->P, c->z, x, y, K, &triv) < 1e-10 || triv) break;
        }
        if (triv) { *bad = 1; return 0.0; }
    }
    memcpy(c->K, K, NC * sizeof *K);
    c->ngood = 1;
    g = rr_g(c->z, c->K, c->beta);
    return c->isP ? -g : g;                        /* increasing in T and in -ln P */
}

static int solve_V(int pp, int isP, double TP, double beta, const double *z, double xtol, st_t *s)
{
    vctx *c = malloc(sizeof *c);
    double lo = isP ? log(1e-4) : TMIN, hi = isP ? log(1e6) : TMAX, u0, ur, a, b;
    int i, k, ok;
    if (!c) return 0;
    c->pp = pp; c->isP = isP; c->beta = beta; c->z = z; c->T = c->P = TP;
    for (k = 0; k < 100; k++) {                    /* starting point from Wilson (or Raoult) K */
        double m = 0.5 * (lo + hi), T = isP ? TP : m, P = isP ? exp(m) : TP;
        for (i = 0; i < NC; i++) c->K[i] = kmodel(pp, i, T, P);
        if ((rr_g(z, c->K, beta) > 0) == !isP) hi = m; else lo = m;
    }
    u0 = 0.5 * (lo + hi);
    c->ngood = 0;
    lo = isP ? log(1e-4) : TMIN; hi = isP ? log(1e6) : TMAX;
    ok = root_inc(fV, c, u0, 0.0, isP ? 0.01 : 0.5, lo, hi, isP ? 1e-9 : xtol, 1e-12, &ur, &a, &b);
    if (ok) {
        s->T = c->T; s->P = c->P; s->beta = beta;
        split(z, c->K, beta, s->x, s->y);
    }
    free(c);
    return ok;
}

/* ------------------------------------------------------------------ Prop3 */
static void put_none(double *cv, double *CL, double *CW, double *cm, int *ph, double *FR,
                     double *HI, double *SI, double *cp, double *Vo, double *Mw)
{
    int i;
    for (i = 0; i < 5; i++) { FR[i] = 0.0; HI[i] = SI[i] = cp[i] = Vo[i] = Mw[i] = UNK; }
    for (i = 0; i < NC; i++) cv[i] = CL[i] = CW[i] = cm[i] = 0.0;
    ph[0] = ph[1] = ph[2] = 0;
}

/* Writes a state in the Prop3 slot order: 0 vapour, 1 light liquid, 2 heavy liquid (always
   absent here), 3 feed (FR-weighted sums), 4 mixed liquid (= slot 1). Absent phases: FR = 0,
   properties -32767, composition 0. */
static void put_state(int pp, int EN, const st_t *s, const double *z, double *cv, double *CL,
                      double *CW, double *cm, int *ph, double *FR, double *HI, double *SI,
                      double *cp, double *Vo, double *Mw)
{
    int k, i;
    put_none(cv, CL, CW, cm, ph, FR, HI, SI, cp, Vo, Mw);
    HI[3] = SI[3] = cp[3] = Vo[3] = 0.0;
    for (k = 0; k < 2; k++) {                      /* k = 0 vapour, 1 light liquid */
        double f = k ? 1.0 - s->beta : s->beta;
        const double *x = k ? s->x : s->y;
        prop_t p;
        if (!(f > 0)) continue;
        phase_props(pp, EN, s->T, s->P, x, !k, 1, &p);
        FR[k] = f; HI[k] = p.H; SI[k] = p.S; cp[k] = p.Cp; Vo[k] = p.V; Mw[k] = p.Mw;
        HI[3] += f * p.H; SI[3] += f * p.S; cp[3] += f * p.Cp; Vo[3] += f * p.V;
        ph[k] = 1;
        for (i = 0; i < NC; i++) (k ? CL : cv)[i] = x[i];
    }
    FR[3] = 1.0; Mw[3] = mw_of(z);
    FR[4] = FR[1]; HI[4] = HI[1]; SI[4] = SI[1]; cp[4] = cp[1]; Vo[4] = Vo[1]; Mw[4] = Mw[1];
    for (i = 0; i < NC; i++) cm[i] = CL[i];
}

static double tolv(double v, double def) { return pos(v) ? v : def; }

/* The flash. The specification follows from which inputs are set (spec 2.3):
   T and P -> PT; P and HI[3] -> PH; P and SI[3] -> PS; P and FR[0] -> PV; T and FR[0] -> TV.
   Returns 0 on success. On failure the unknown T (or P) stays -32767 and every phase is absent. */
EXPORT int Prop3(int pp, int EN, double *te, double *Pr, double *Cf, double *cv, double *CL,
                 double *CW, double *cm, int *ph, double *FR, double *HI, double *SI, double *cp,
                 double *Vo, double *Mw, double GS, const tPhysPropTol *tol, int db)
{
    double z[MAXNC], T = *te, P = *Pr, Hs = HI[3], Ss = SI[3], Fv = FR[0];
    double tT = tolv(tol ? tol->Temp : UNK, 1e-4), tH = tolv(tol ? tol->Enth : UNK, 1.0);
    double tS = tolv(tol ? tol->Entr : UNK, 0.01);
    int kT = pos(T), kP = pos(P), mode = 0, ok = 0;
    st_t *s = malloc(sizeof *s);
    if (pp < 0 || pp > 3) pp = 0;
    if (EN < 0 || EN > 3) EN = 0;
    if (kT && kP) mode = 1;
    else if (kP && known(Hs)) mode = 2;
    else if (kP && known(Ss)) mode = 3;
    else if (kP && known(Fv) && Fv >= 0 && Fv <= 1) mode = 4;
    else if (kT && known(Fv) && Fv >= 0 && Fv <= 1) mode = 5;
    if (s && mode && load_z(Cf, z)) switch (mode) {
        case 1: flash_pt(pp, T, P, z, s); ok = 1; break;
        case 2: ok = solve_T(pp, EN, P, z, Hs, 0, GS, 1e-2 * tT, 1e-3 * tH, s); break;
        case 3: ok = solve_T(pp, EN, P, z, Ss, 1, GS, 1e-2 * tT, 1e-3 * tS, s); break;
        case 4: ok = pp != 0 && solve_V(pp, 0, P, Fv, z, 1e-2 * tT, s); break;
        case 5: ok = pp != 0 && solve_V(pp, 1, T, Fv, z, 1e-2 * tT, s); break;
    }
    if (ok) {
        put_state(pp, EN, s, z, cv, CL, CW, cm, ph, FR, HI, SI, cp, Vo, Mw);
        *te = s->T; *Pr = s->P;
    } else {
        put_none(cv, CL, CW, cm, ph, FR, HI, SI, cp, Vo, Mw);
        if (mode != 1 && mode != 5) *te = UNK;
        if (mode == 5) *Pr = UNK;
    }
    TRACE(db, "Prop3 pp=%d EN=%d mode=%d ok=%d T=%g K P=%g kPa FR0=%g H=%g\n", pp, EN, mode, ok,
          *te, *Pr, FR[0], HI[3]);
    free(s);
    return ok ? 0 : 1;
}

/* =========================================================== speed of sound (spec 2.4) */
/* c^2 = dP/drho along the isentrope through the state s: two PS flashes at P(1 -+ 1e-3). This
   covers vapour, liquid and the homogeneous-equilibrium two-phase mixture alike. */
static double sonic_at(int pp, int EN, const st_t *s, const double *z)
{
    st_t *t = malloc(sizeof *t);
    double H, S0, V, rho[2], Mw = mw_of(z), c = UNK;
    int k;
    if (!t) return UNK;
    st_tot(pp, EN, s, &H, &S0, &V);
    for (k = 0; k < 2; k++) {
        double S1;
        if (!solve_T(pp, EN, s->P * (k ? 1.001 : 0.999), z, S0, 1, s->T, 1e-9 * s->T, 1e-9, t)) break;
        st_tot(pp, EN, t, &H, &S1, &V);
        rho[k] = Mw / V;
    }
    if (k == 2 && rho[1] > rho[0]) c = sqrt(0.002 * s->P * 1000.0 / (rho[1] - rho[0]));
    free(t);
    return isfinite(c) ? c : UNK;
}

/* Sonic velocity [m/s] at Pr [kPa] for the stream of enthalpy h (te is always -32767 from the
   caller; a known te is used directly). Falls back to sqrt(k P / rho), k = cp/(cp - R). */
EXPORT int SonicVelocity(int pp, int EN, double Pr, double te, double h, double *FE, double Mw,
                         double DE, double cp, double *Sv, const tPhysPropTol *tol, int db)
{
    double z[MAXNC], c = UNK;
    st_t *s = malloc(sizeof *s);
    (void)Mw; (void)tol;
    if (pp < 0 || pp > 3) pp = 0;
    if (EN < 0 || EN > 3) EN = 0;
    if (s && pos(Pr) && load_z(FE, z)) {
        int ok = 0;
        if (pos(te)) { flash_pt(pp, te, Pr, z, s); ok = 1; }
        else if (known(h)) ok = solve_T(pp, EN, Pr, z, h, 0, UNK, 1e-7, 1e-5, s);
        if (ok) c = sonic_at(pp, EN, s, z);
    }
    if (!pos(c) && pos(cp) && cp > 1.01 * RG && pos(DE) && pos(Pr))
        c = sqrt(cp / (cp - RG) * Pr * 1000.0 / DE);
    *Sv = c;
    TRACE(db, "SonicVelocity P=%g kPa h=%g -> %g m/s\n", Pr, h, c);
    free(s);
    return pos(c) ? 0 : 1;
}

/* ============================================================ choke pressure (spec 2.6) */
typedef struct { int pp, EN, tight; const double *z; double h0, G, Mw, rho, c, T, h; st_t s; } chk_t;

/* ln(rho c / G) at pressure exp(u); increasing in P. The static state lies on h = h0, or with
   tight on h = h0 - c^2/2 (at the choke the velocity is the sonic velocity c, so this is the
   energy balance with kinetic energy; it converges fast, unlike h = h0 - (G/rho)^2/2 near M = 1). */
static double fchoke(double u, void *v, int *bad)
{
    chk_t *k = v;
    double P = exp(u), h = k->h0, H, S, V, hn;
    int it;
    for (it = 0; it < 20; it++) {
        if (!solve_T(k->pp, k->EN, P, k->z, h, 0, k->T, 1e-7, 1e-5, &k->s)) { *bad = 1; return 0.0; }
        st_tot(k->pp, k->EN, &k->s, &H, &S, &V);
        k->rho = k->Mw / V; k->T = k->s.T;
        k->c = sonic_at(k->pp, k->EN, &k->s, k->z);
        if (!pos(k->c)) { *bad = 1; return 0.0; }
        if (!k->tight) break;
        hn = k->h0 - 0.5 * k->c * k->c * k->Mw / 1000.0;
        if (fabs(hn - h) < 1e-4) break;
        h = hn;
    }
    k->h = h;
    return log(k->rho * k->c / k->G);
}

/* Pressure [kPa] at which the mass flux ma/(3600 ar) equals rho c on the enthalpy line p4.
   The sign of rho c - G at the supplied Pr decides the search direction (pd agrees with it
   whenever the caller's premise holds). Returns 1 when found, 0 otherwise. */
EXPORT int PressureChoke(int pp, int EN, double ar, double ma, double p4, double *Pr, double *te,
                         double *FE, const tPhysPropTol *tol, double *Ro, double *VE, double *p11,
                         int tighter, int pd, int db)
{
    double z[MAXNC], u, a, b;
    chk_t *k = malloc(sizeof *k);
    int ok = 0, bad = 0;
    (void)tol; (void)pd;
    *Ro = *VE = *p11 = UNK;
    if (pp < 0 || pp > 3) pp = 0;
    if (EN < 0 || EN > 3) EN = 0;
    if (k && pos(ar) && pos(ma) && known(p4) && pos(*Pr) && load_z(FE, z)) {
        k->pp = pp; k->EN = EN; k->tight = 0; k->z = z; k->h0 = p4;
        k->G = ma / 3600.0 / ar; k->Mw = mw_of(z); k->T = pos(*te) ? *te : UNK;
        ok = root_inc(fchoke, k, log(*Pr), 0.0, 0.02, log(1e-3), log(1e6), 1e-7, 1e-9, &u, &a, &b);
        if (ok && tighter) {                       /* refine on h = p4 - v^2/2 from that pressure */
            chk_t *k2 = malloc(sizeof *k2);
            double u2;
            if (k2) {
                *k2 = *k; k2->tight = 1;
                if (root_inc(fchoke, k2, u, 0.0, 0.005, log(1e-3), log(1e6), 1e-9, 1e-10, &u2, &a, &b)) {
                    *k = *k2; u = u2;
                }
                free(k2);
            }
        }
        if (ok) {
            *Pr = exp(u); *te = k->T; *Ro = k->rho; *VE = k->c; *p11 = k->G / k->rho / k->c;
        } else {
            k->T = pos(*te) ? *te : UNK;
            fchoke(log(*Pr), k, &bad);             /* report the state at the supplied pressure */
            if (!bad) { *Ro = k->rho; *VE = k->c; *p11 = k->G / k->rho / k->c; }
        }
    }
    TRACE(db, "PressureChoke ok=%d P=%g kPa T=%g K rho=%g c=%g\n", ok, *Pr, *te, *Ro, *VE);
    free(k);
    return ok;
}

/* ============================================================ transport properties (spec 3) */
/* Chung et al. dilute-gas viscosity of one component, micropoise. */
static double mu_chung(const tCompData *d, double T)
{
    double Ts = 1.2593 * T / d->Tc;
    double Om = 1.16145 * pow(Ts, -0.14874) + 0.52487 * exp(-0.77320 * Ts) + 2.16178 * exp(-2.43787 * Ts);
    double Fc = fmax(1.0 - 0.2756 * d->Omega, 0.1);
    return 40.785 * Fc * sqrt(d->MolWt * T) / (pow(d->Vc * 1000.0, 2.0 / 3.0) * Om);
}

/* Vapour mixture viscosity, cP (Herning-Zipperer). */
static double mu_vap(const double *y, double T)
{
    double n = 0.0, d = 0.0;
    int i;
    for (i = 0; i < NC; i++)
        if (y[i] > 0) {
            double s = y[i] * sqrt(CP[i].d.MolWt);
            n += s * mu_chung(&CP[i].d, T); d += s;
        }
    return d > 0 ? n / d * 1e-4 : UNK;
}

/* Liquid viscosity, cP: log10 mu_i = Visc0 (1/T - 1/Visc1) per component, ln mu = sum x ln mu_i. */
static double mu_liq(const double *x, double T)
{
    double l = 0.0, s = 0.0;
    int i;
    for (i = 0; i < NC; i++)
        if (x[i] > 0) {
            double e = CP[i].d.Visc0 * (1.0 / T - 1.0 / CP[i].d.Visc1);
            l += x[i] * log(10.0) * clampd(isfinite(e) ? e : 0.0, -3.0, 7.0);
            s += x[i];
        }
    return s > 0 ? exp(l / s) : UNK;
}

EXPORT int ViscVapour(double *FE, double te, double *Vi)
{
    double y[MAXNC];
    *Vi = pos(te) && load_z(FE, y) ? mu_vap(y, te) : UNK;
    return pos(*Vi) ? 0 : 1;
}

/* Pr [kPa] and DE [kg/m3] are accepted but not used: no pressure correction is applied. */
EXPORT int ViscLiquid(double *FE, double Pr, double te, double DE, double *Vi)
{
    double x[MAXNC];
    (void)Pr; (void)DE;
    *Vi = pos(te) && load_z(FE, x) ? mu_liq(x, te) : UNK;
    return pos(*Vi) ? 0 : 1;
}

/* Vapour thermal conductivity, W/(m K): modified Eucken per component, Wassiljewa with the
   Mason-Saxena factors, plus the Stiel-Thodos dense-gas term when DE (kg/m3) is known. */
EXPORT int ThermCondVapour(double *FE, double te, double DE, double *Tc)
{
    double y[MAXNC], mu[MAXNC], lam[MAXNC], l = 0.0, Tm = 0, Vm = 0, Zm = 0, Mm = 0;
    int i, j;
    if (!pos(te) || !load_z(FE, y)) { *Tc = UNK; return 1; }
    for (i = 0; i < NC; i++) {
        const tCompData *d = &CP[i].d;
        double cv = fmax(cpig_i(d, te) - RG, 1.5 * RG);
        mu[i] = mu_chung(d, te) * 1e-7;                                  /* Pa s */
        lam[i] = mu[i] / d->MolWt * (1.32 * cv + 1.77 * RG) * 1000.0;
    }
    for (i = 0; i < NC; i++) {
        double den = 0.0;
        if (!(y[i] > 0)) continue;
        for (j = 0; j < NC; j++) {
            double mi = CP[i].d.MolWt, mj = CP[j].d.MolWt, t;
            if (!(y[j] > 0)) continue;
            t = 1.0 + sqrt(mu[i] / mu[j]) * pow(mj / mi, 0.25);
            den += y[j] * t * t / sqrt(8.0 * (1.0 + mi / mj));
        }
        l += y[i] * lam[i] / den;
        Tm += y[i] * CP[i].d.Tc; Vm += y[i] * CP[i].d.Vc; Mm += y[i] * CP[i].d.MolWt;
        Zm += y[i] * CP[i].d.pc * CP[i].d.Vc / (RG * CP[i].d.Tc);
    }
    if (pos(DE)) {
        double rr = fmin(DE / Mm * Vm, 2.8), Pcb = Zm * 0.08314 * Tm / Vm, dl;
        double gam = 210.0 * pow(Tm * Mm * Mm * Mm / pow(Pcb, 4), 1.0 / 6.0);
        if (rr < 0.5) dl = 1.22e-2 * (exp(0.535 * rr) - 1.0);
        else if (rr < 2.0) dl = 1.14e-2 * (exp(0.67 * rr) - 1.069);
        else dl = 2.60e-3 * (exp(1.155 * rr) + 2.016);
        l += dl / (gam * pow(Zm, 5));
    }
    *Tc = isfinite(l) && l > 0 ? l : UNK;
    return pos(*Tc) ? 0 : 1;
}

/* Liquid thermal conductivity, W/(m K): Sato-Riedel per component, mixed by the power law
   lam = (sum w_i lam_i^-2)^-1/2 on mass fractions. */
EXPORT int ThermCondLiquid(double *FE, double te, double *Tc)
{
    double x[MAXNC], s = 0.0, m;
    int i;
    if (!pos(te) || !load_z(FE, x)) { *Tc = UNK; return 1; }
    m = mw_of(x);
    for (i = 0; i < NC; i++) {
        const tCompData *d = &CP[i].d;
        double tr = fmin(te / d->Tc, 1.0), tb = fmin(d->Nbp / d->Tc, 0.99), li;
        if (!(x[i] > 0)) continue;
        li = 1.11 / sqrt(d->MolWt) * (3.0 + 20.0 * pow(1.0 - tr, 2.0 / 3.0)) / (3.0 + 20.0 * pow(1.0 - tb, 2.0 / 3.0));
        s += x[i] * d->MolWt / m / (li * li);
    }
    *Tc = s > 0 ? 1.0 / sqrt(s) : UNK;
    return pos(*Tc) ? 0 : 1;
}

/* Surface tension, dyn/cm: Brock-Bird per component (0 above Tc), mole-fraction average. */
EXPORT int SurfTenLiquid(double *FE, double te, double *St)
{
    double x[MAXNC], s = 0.0;
    int i;
    if (!pos(te) || !load_z(FE, x)) { *St = UNK; return 1; }
    for (i = 0; i < NC; i++) {
        const tCompData *d = &CP[i].d;
        double pcb = d->pc / 100.0, tb = fmin(d->Nbp / d->Tc, 0.99), tr = te / d->Tc, Q;
        if (!(x[i] > 0) || tr >= 1.0) continue;
        Q = 0.1196 * (1.0 + tb * log(pcb / 1.01325) / (1.0 - tb)) - 0.279;
        s += x[i] * fmax(pow(pcb, 2.0 / 3.0) * cbrt(d->Tc) * Q * pow(1.0 - tr, 11.0 / 9.0), 0.0);
    }
    *St = s;
    return 0;
}

/* ================================================ component estimates (spec 4.3, 4.4) */
/* Letsou-Stiel liquid viscosity, cP (Tc K, pc bar). */
static double letsou(double Mw, double Tc, double pc, double w, double tr)
{
    double xi = 2173.424 * pow(Tc, 1.0 / 6.0) / (sqrt(Mw) * pow(pc * 1e5, 2.0 / 3.0));
    return ((0.015174 - 0.02135 * tr + 0.0075 * tr * tr) + w * (0.042552 - 0.07674 * tr + 0.034 * tr * tr)) / xi;
}

/* VA, Vb of log10 mu[cP] = VA (1/T - 1/Vb), fitted through Letsou-Stiel at Tr = 0.6 and 0.8
   (used for every item type). Returns 0 on success, 1 when Mw, Tc, pc or omega are missing. */
EXPORT int ViscParam(int tY, double Mw, double Tc, double pc, double Vc, double Vchar, double w,
                     double Wsrk, double Nbp, double sd, double *VA, double *Vb)
{
    double t1, t2, m1, m2, a;
    (void)tY; (void)Vc; (void)Vchar; (void)Nbp; (void)sd;
    *VA = *Vb = UNK;
    if (!known(w)) w = Wsrk;
    if (!pos(Mw) || !pos(Tc) || !pos(pc) || !known(w)) return 1;
    t1 = 0.6 * Tc; t2 = 0.8 * Tc;
    m1 = letsou(Mw, Tc, pc, w, 0.6); m2 = letsou(Mw, Tc, pc, w, 0.8);
    if (!(m1 > m2 && m2 > 0)) return 1;
    a = (log10(m1) - log10(m2)) / (1.0 / t1 - 1.0 / t2);
    *VA = a;
    *Vb = 1.0 / (1.0 / t1 - log10(m1) / a);
    if (!pos(*Vb)) { *VA = *Vb = UNK; return 1; }
    return 0;
}

/* COSTALD reduced volumes (Hankinson-Thomson). */
static double costald_v0(double tr)
{
    double t = cbrt(1.0 - tr);
    return 1.0 + t * (-1.52816 + t * (1.43907 + t * (-0.81446 + t * 0.190454)));
}
static double costald_vd(double tr)
{ return (-0.296123 + tr * (0.386914 + tr * (-0.0427258 - 0.0480645 * tr))) / (tr - 1.00001); }

/* COSTALD characteristic volume V* [m3/kmol]: COSTALD inverted at 288.15 K on the standard
   density when possible, else the Hankinson-Thomson generalised form; 0 when neither works. */
EXPORT int PureVchar(double rh, double om, double Mw, double Tc, double pc, double tb, double p6, double *Vc)
{
    double w = known(om) ? om : p6, tr = pos(Tc) ? 288.15 / Tc : 0.0;
    (void)tb;
    *Vc = 0.0;
    if (pos(rh) && pos(Mw) && known(w) && tr >= 0.25 && tr <= 0.95) {
        double d = costald_v0(tr) * (1.0 - w * costald_vd(tr));
        if (d > 0) *Vc = Mw / rh / d;
    }
    if (!(*Vc > 0) && pos(Tc) && pos(pc) && known(w))
        *Vc = 0.08314 * Tc / pc * (0.2905331 - 0.08057958 * w + 0.02276965 * w * w);
    if (!(*Vc > 0) || !isfinite(*Vc)) *Vc = 0.0;
    return *Vc > 0 ? 0 : 1;
}

/* ====================================================== pipe pressure drop (spec 5) */
/* Darcy friction factor: laminar 64/Re below Re 2000, Round (fm = 0) or Chen (fm = 1) above
   4000, linear in between. rr = roughness / diameter. */
static double darcy_turb(int fm, double Re, double rr)
{
    double x;
    if (fm == 0) x = 1.8 * log10(Re / (0.135 * Re * rr + 6.5));
    else x = -2.0 * log10(rr / 3.7065 - 5.0452 / Re * log10(pow(rr, 1.1098) / 2.8257 + 5.8506 / pow(Re, 0.8981)));
    return 1.0 / (x * x);
}

static double darcy(int fm, double Re, double rr)
{
    rr = clampd(known(rr) ? rr : 0.0, 0.0, 0.1);
    if (!(Re > 1e-9)) Re = 1e-9;
    if (Re <= 2000.0) return 64.0 / Re;
    if (Re >= 4000.0) return darcy_turb(fm, Re, rr);
    return 0.032 + (Re - 2000.0) / 2000.0 * (darcy_turb(fm, 4000.0, rr) - 0.032);
}

typedef struct { double D, L, A, G, rr, rf, Ka, Kb, Re, f, K, Le, fLD; } pipe_t;

/* Geometry (inches to m), mass flux, and Re / f / fittings K = Ka + Kb f_fit at viscosity mu [cP]. */
static int pipe_geom(double fl, const tPipeDataSimple *pd, pipe_t *p)
{
    p->D = pos(pd->Diameter) ? 0.0254 * pd->Diameter : 0.0;
    if (!(p->D > 0) || !known(fl)) return 0;
    p->L = (known(pd->Length) && pd->Length > 0 ? pd->Length : 0.0) *
           (pos(pd->LengthMultipler) ? pd->LengthMultipler : 1.0);
    p->A = PI_ * p->D * p->D / 4.0;
    p->G = fabs(fl) / 3600.0 / p->A;
    p->rr = known(pd->Rough) && pd->Rough > 0 ? 0.0254 * pd->Rough / p->D : 0.0;
    p->rf = known(pd->FittingRough) && pd->FittingRough >= 0 ? 0.0254 * pd->FittingRough / p->D : p->rr;
    p->Ka = known(pd->Ka) ? pd->Ka : 0.0;
    p->Kb = known(pd->Kb) ? pd->Kb : 0.0;
    return 1;
}

static void pipe_fric(int fm, double mu, pipe_t *p)
{
    p->Re = p->G * p->D / (mu * 1e-3);
    p->f = darcy(fm, p->Re, p->rr);
    p->K = fmax(p->Ka + p->Kb * darcy(fm, p->Re, p->rf), 0.0);
    p->Le = p->K * p->D / p->f;
    p->fLD = p->f * p->L / p->D + p->K;
}

static void res_fail(tPipeResultsSimple *r, double p2)
{
    r->Pressure = known(p2) ? p2 : UNK;
    r->dpA = r->dpF = r->DpG = r->Holdup = r->FittingsLength = r->Reynolds = 0.0;
    r->FrictionFactor = UNK;
    r->Velocity0 = r->Velocity1 = 0.0;
    r->Regime = 1;
}

/* Mean of the valid positive values of the two ends, else -32767 (spec 10.6). */
static double pick(double a, double b)
{
    int ka = pos(a), kb = pos(b);
    return ka && kb ? 0.5 * (a + b) : ka ? a : kb ? b : UNK;
}

/* P/rho [Pa m3/kg] of the gas from the feed properties of the two ends (isothermal ideal-gas
   scaling, Interp = 1), mean viscosity (0.01 cP if neither end has one) and k = cp/(cp - R). */
static int gas_props(const tPipeProps *PI, const tPipeProps *Po, double *c2, double *mu, double *k)
{
    double rI = pos(PI->RefPres) && pos(PI->Feed.density) ? PI->RefPres * 1e5 / PI->Feed.density : UNK;
    double rO = pos(Po->RefPres) && pos(Po->Feed.density) ? Po->RefPres * 1e5 / Po->Feed.density : UNK;
    double cp = pick(PI->Feed.cp, Po->Feed.cp);
    *c2 = pick(rI, rO);
    *mu = pick(PI->Feed.Viscosity, Po->Feed.Viscosity);
    if (!pos(*mu)) *mu = 0.01;
    *k = pos(cp) && cp > 1.02 * RG ? cp / (cp - RG) : UNK;
    return pos(*c2);
}

/* Splits P1 - P2 (Pa) into acceleration and friction, adds the static head, fills Prst (bar). */
static int gas_out(tPipeResultsSimple *r, double p2, const pipe_t *p, double P1, double r1,
                   double r2, double elev)
{
    double dpA = p->G * p->G * (1.0 / r2 - 1.0 / r1) / 1e5;
    double dpG = known(elev) ? 0.5 * (r1 + r2) * GRAV * elev / 1e5 : 0.0;
    r->dpA = dpA;
    r->dpF = (P1 - p2 * 1e5) / 1e5 - dpA;
    r->DpG = dpG;
    r->Pressure = p2 + r->dpF + r->dpA + r->DpG;
    r->Holdup = 0.0;
    r->FittingsLength = p->Le;
    r->Reynolds = p->Re;
    r->FrictionFactor = p->f;
    r->Velocity0 = p->G / r1;
    r->Velocity1 = p->G / r2;
    r->Regime = 1;
    if (!(r->Pressure > 0) || !isfinite(r->Pressure)) { res_fail(r, p2); return 0; }
    return 1;
}

/* Isothermal gas: P1^2 - P2^2 = (P/rho) G^2 [f L/D + K + 2 ln(P1/P2)], largest (subsonic) root.
   When the isothermal choke pressure sqrt(P/rho) G exceeds p2 the pipe exit sits at it. */
static double fiso(double P1, double P2, double cg, double fLD)
{ return P1 * P1 - P2 * P2 - cg * (fLD + 2.0 * log(P1 / P2)); }

static int iso_core(double p2, double c2, pipe_t *p, double elev, tPipeResultsSimple *r)
{
    double cg = c2 * p->G * p->G, P2 = fmax(p2 * 1e5, sqrt(cg)), P1 = P2;
    int it;
    if (fiso(P1, P2, cg, p->fLD) < 0) {
        for (it = 0; it < 200 && fiso(P1, P2, cg, p->fLD) < 0; it++) P1 *= 2.0;
        for (it = 0; it < 100; it++) {              /* Newton from the right on a convex function */
            double step = fiso(P1, P2, cg, p->fLD) / (2.0 * P1 - 2.0 * cg / P1);
            P1 -= step;
            if (fabs(step) < 1e-13 * P1) break;
        }
    }
    return gas_out(r, p2, p, P1, P1 / c2, P2 / c2, elev);
}

EXPORT int IsoVapDp(int fm, double p2, double fl, tPipeProps *PI, tPipeProps *Po,
                    const tPipeDataSimple *Pdta, tPipeResultsSimple *Prst, int Interp, double Pg, double pt)
{
    pipe_t p;
    double c2, mu, k;
    (void)Interp; (void)Pg; (void)pt;             /* closed-form bracket: no guess or tolerance needed */
    if (!pos(p2) || !gas_props(PI, Po, &c2, &mu, &k) || !pipe_geom(fl, Pdta, &p)) {
        res_fail(Prst, p2);
        return 0;
    }
    pipe_fric(fm, mu, &p);
    return iso_core(p2, c2, &p, Pdta->Elevation, Prst);
}

/* Fanno-flow functions: f Lmax/D, P/P*, rho/rho*. */
static double fanno(double M, double k)
{
    double m2 = M * M;
    return (1.0 - m2) / (k * m2) + (k + 1.0) / (2.0 * k) * log((k + 1.0) * m2 / (2.0 + (k - 1.0) * m2));
}
static double fanno_p(double M, double k) { return sqrt((k + 1.0) / (2.0 + (k - 1.0) * M * M)) / M; }
static double fanno_r(double M, double k) { return sqrt((2.0 + (k - 1.0) * M * M) / (k + 1.0)) / M; }

/* Adiabatic gas (Fanno): Mach M2 at the known end (capped at 1, the exit then sits at the choke
   pressure), M1 from fLmax/D(M1) = fLmax/D(M2) + f Le/D + K, P1 and rho1 from the Fanno ratios.
   Without cp, or at negligible Mach, it is the isothermal answer. */
EXPORT int AdiaVapDp(int fm, double p2, double fl, tPipeProps *PI, tPipeProps *Po,
                     const tPipeDataSimple *Pdta, tPipeResultsSimple *Prst, int Interp, double Pg, double pt)
{
    pipe_t p;
    double c2, mu, k, P2, M2, lo, hi, tgt, M1 = 0, r2;
    int it;
    (void)Interp; (void)Pg; (void)pt;
    if (!pos(p2) || !gas_props(PI, Po, &c2, &mu, &k) || !pipe_geom(fl, Pdta, &p)) {
        res_fail(Prst, p2);
        return 0;
    }
    pipe_fric(fm, mu, &p);
    P2 = p2 * 1e5;
    M2 = pos(k) ? p.G * sqrt(c2 / k) / P2 : 0.0;
    if (!(M2 >= 1e-4)) return iso_core(p2, c2, &p, Pdta->Elevation, Prst);
    if (M2 > 1.0) { P2 = p.G * sqrt(c2 / k); M2 = 1.0; }
    tgt = fanno(M2, k) + p.fLD;
    lo = log(1e-12); hi = log(M2);
    for (it = 0; it < 200; it++) {                 /* fLmax/D falls with M: bisection on ln M */
        double m = 0.5 * (lo + hi);
        if (fanno(exp(m), k) > tgt) lo = m; else hi = m;
        if (hi - lo < 1e-14) break;
    }
    M1 = exp(0.5 * (lo + hi));
    r2 = P2 / c2;
    return gas_out(Prst, p2, &p, P2 * fanno_p(M1, k) / fanno_p(M2, k),
                   r2 * fanno_r(M1, k) / fanno_r(M2, k), r2, Pdta->Elevation);
}

/* ---------------------------------------------------------------- NewTwoPhaseDp (spec 5.2) */
typedef struct { double P, T, h, beta, rho, mu, xm, vel, rhol, rhov, mul, muv, hold; } node_t;

/* Node from a flashed state: homogeneous density, McAdams viscosity, mass quality, no-slip
   liquid holdup. */
static void node_fill(int VL, int EN, const st_t *s, double Mw, double G, double h, node_t *n)
{
    prop_t pv, pl;
    double H, S, V, im = 0.0;
    st_tot(VL, EN, s, &H, &S, &V);
    n->P = s->P / 100.0; n->T = s->T; n->h = h; n->beta = s->beta;
    n->rho = Mw / V; n->vel = G / n->rho;
    n->xm = 0.0; n->hold = 0.0; n->rhov = n->rhol = n->muv = n->mul = UNK;
    if (s->beta > 0) {
        phase_props(VL, EN, s->T, s->P, s->y, 1, 0, &pv);
        n->rhov = pv.Mw / pv.V; n->muv = mu_vap(s->y, s->T);
        n->xm = s->beta * pv.Mw / Mw;
        im += n->xm / n->muv;
    }
    if (s->beta < 1) {
        phase_props(VL, EN, s->T, s->P, s->x, 0, 0, &pl);
        n->rhol = pl.Mw / pl.V; n->mul = mu_liq(s->x, s->T);
        n->hold = (1.0 - s->beta) * pl.V / V;
        im += (1.0 - n->xm) / n->mul;
    }
    n->mu = 1.0 / im;
}

/* Node at Pbar [bar] on the energy line h + v^2/2 = hst, v = G/rho (secant on the static h,
   starting from the guess hg). */
static int node_eval(int VL, int EN, const double *z, double Mw, double G, double Pbar, double hst,
                     double hg, double Tg, node_t *n)
{
    st_t *s = malloc(sizeof *s);
    double h = hg, hp = 0.0, Fp = 0.0, H, S, V;
    int it;
    if (!s) return 0;
    for (it = 0; it < 40; it++) {
        double ke, F, hn;
        if (!solve_T(VL, EN, Pbar * 100.0, z, h, 0, Tg, 1e-6, 1e-4, s)) { free(s); return 0; }
        st_tot(VL, EN, s, &H, &S, &V);
        Tg = s->T;
        ke = 0.5 * (G * V / Mw) * (G * V / Mw) * Mw / 1000.0;
        F = h + ke - hst;
        if (fabs(F) < 1e-3) break;
        hn = (it == 0 || F == Fp) ? hst - ke : h - F * (h - hp) / (F - Fp);
        hp = h; Fp = F; h = hn;
    }
    node_fill(VL, EN, s, Mw, G, h, n);
    free(s);
    return 1;
}

typedef struct { double fr, fit, grav, acc, Re, f, ffit; } edp_t;

/* Pressure drop [Pa] over one element from the upstream node a to the downstream node b:
   homogeneous Darcy friction (Lockhart-Martinelli with Chisholm C = 20 for PM 5), fittings
   K / EL, no-slip static head (no downhill recovery when ihc), acceleration (none for PM 6). */
static double elem_dp(int PM, int Ff, const pipe_t *p, const node_t *a, const node_t *b,
                      double dL, double dz, int EL, int ihc, edp_t *o)
{
    double G = p->G, vm = 0.5 * (1.0 / a->rho + 1.0 / b->rho), xq = 0.5 * (a->xm + b->xm);
    o->Re = G * p->D / (0.5 * (a->mu + b->mu) * 1e-3);
    o->f = darcy(Ff, o->Re, p->rr);
    o->ffit = darcy(Ff, o->Re, p->rf);
    o->fr = o->f * dL / p->D * G * G * vm / 2.0;
    o->fit = fmax(p->Ka + p->Kb * o->ffit, 0.0) / EL * G * G * vm / 2.0;
    if (PM == 5 && xq > 1e-6 && xq < 1.0 - 1e-6 && pos(a->rhol) && pos(b->rhol) && pos(a->rhov) && pos(b->rhov)) {
        double rl = 0.5 * (a->rhol + b->rhol), rv = 0.5 * (a->rhov + b->rhov);
        double ml = 0.5 * (a->mul + b->mul), mv = 0.5 * (a->muv + b->muv);
        double gl = G * (1.0 - xq), gv = G * xq;
        double dpl = darcy(Ff, gl * p->D / (ml * 1e-3), p->rr) * dL / p->D * gl * gl / (2.0 * rl);
        double dpv = darcy(Ff, gv * p->D / (mv * 1e-3), p->rr) * dL / p->D * gv * gv / (2.0 * rv);
        double X = sqrt(dpl / dpv);
        o->fr = (1.0 + 20.0 / X + 1.0 / (X * X)) * dpl;
    }
    o->grav = 0.5 * (a->rho + b->rho) * GRAV * dz;
    if (ihc && dz < 0) o->grav = 0.0;
    o->acc = PM == 6 ? 0.0 : G * G * (1.0 / b->rho - 1.0 / a->rho);
    return o->fr + o->fit + o->grav + o->acc;
}

/* The stream's enthalpy: hs[EL], else any other set hs node, else a PT flash at TS[EL] (C) when
   that is set. With none of them, this fails. */
static int known_h(int VL, int EN, int EL, const double *hs, const double *TS, double P, const double *z, double *h)
{
    int i;
    for (i = EL; i >= 0; i--) if (known(hs[i]) && hs[i] != 0.0) { *h = hs[i]; return 1; }
    if (known(TS[EL]) && TS[EL] != 0.0 && TS[EL] + TC0 > TMIN) {
        st_t *s = malloc(sizeof *s);
        double S, V;
        if (!s) return 0;
        flash_pt(VL, TS[EL] + TC0, P * 100.0, z, s);
        st_tot(VL, EN, s, h, &S, &V);
        free(s);
        return 1;
    }
    return 0;
}

/* Two-phase pipe drop, marched from the known node EL (ps[EL] = p2, bar) to node 0 over EL
   elements, with a PH flash at every node on the adiabatic energy line h + v^2/2 = hs (hs taken as
   the conserved stagnation enthalpy). If the flow would be faster than sound at p2 the exit sits
   at the choke pressure (the jump counts in dpF). PM 2-8 all use the homogeneous model except
   PM 5 (Lockhart-Martinelli friction) and PM 6 (no acceleration); Beggs-Brill, Dukler and
   Orkiszewski holdups are not implemented (paynecorr and bo are therefore not used). */
EXPORT int NewTwoPhaseDp(int Ff, int PM, int EL, int nc, int VL, int EN, const tPipeDataSimple *pd,
                         tPipeResultsSimple *Pr, double fl, double *ps, double *hs, double *MO,
                         double *TS, double *vs, double TL, const tPhysPropTol *tol, int db,
                         int ihc, int bo, int paynecorr)
{
    double z[MAXNC], h0, Mw, dL, dz, sumRe = 0, sumf = 0, sumff = 0, hold = 0, lastdp, rtol;
    double dpF = 0, dpA = 0, dpG = 0;
    node_t *nd;
    pipe_t p;
    edp_t e;
    chk_t *k;
    int i, it, ok = 1, two = 0, done = 0;
    (void)tol; (void)bo; (void)paynecorr;
    if (EL < 1 || EL > 100000 || !ps) { if (Pr) res_fail(Pr, UNK); return 0; }
    if (VL < 0 || VL > 3) VL = 0;
    if (EN < 0 || EN > 3) EN = 0;
    if (nc != NC || !pos(ps[EL]) || !load_z(MO, z) || !pipe_geom(fl, pd, &p) ||
        !known_h(VL, EN, EL, hs, TS, ps[EL], z, &h0) || !(nd = malloc((EL + 1) * sizeof *nd))) {
        res_fail(Pr, ps[EL]);
        for (i = 0; i <= EL; i++) { if (TS) TS[i] = UNK; if (vs) vs[i] = 0.0; }
        TRACE(db, "NewTwoPhaseDp: missing input (props open, composition, geometry or enthalpy)\n");
        return 0;
    }
    Mw = mw_of(z);
    dL = p.L / EL;
    dz = known(pd->Elevation) ? pd->Elevation / EL : 0.0;
    rtol = fmax(known(TL) && TL > 0 ? 1e-2 * TL : 1e-7, 1e-10);
    if ((k = malloc(sizeof *k))) {               /* hs is the conserved (stagnation) enthalpy */
        double u, a, b;
        int bad = 0;
        k->pp = VL; k->EN = EN; k->tight = 1; k->z = z; k->h0 = h0; k->G = p.G; k->Mw = Mw; k->T = UNK;
        if (fchoke(log(ps[EL] * 100.0), k, &bad) < 0 && !bad &&
            root_inc(fchoke, k, log(ps[EL] * 100.0), 0.0, 0.01, log(ps[EL] * 100.0), log(1e6),
                     1e-9, 1e-10, &u, &a, &b)) {
            node_fill(VL, EN, &k->s, Mw, p.G, k->h, &nd[EL]);   /* faster than sound at p2: */
            dpF += nd[EL].P - ps[EL];                             /* the exit sits at the choke */
            TRACE(db, "NewTwoPhaseDp: choked exit at %g bar (p2 %g bar)\n", nd[EL].P, ps[EL]);
        } else if (!node_eval(VL, EN, z, Mw, p.G, ps[EL], h0, h0, UNK, &nd[EL])) ok = 0;
        free(k);
    } else ok = 0;
    if (!ok) {                                   /* no state at the known end */
        memset(&nd[EL], 0, sizeof nd[EL]);
        nd[EL].P = ps[EL]; nd[EL].T = TC0; nd[EL].h = h0; nd[EL].beta = 1.0;
    } else {
        lastdp = 1e-4 * nd[EL].P;
        for (i = EL - 1; i >= 0 && ok; i--) {
            node_t *a = &nd[i], *b = &nd[i + 1];
            double P, Pp = 0, rp = 0, r = 0, dp;
            P = known(ps[i]) && known(ps[i + 1]) && ps[i] > ps[i + 1] ? b->P + (ps[i] - ps[i + 1]) : b->P + lastdp;
            for (it = 0; it < 60; it++) {
                double Pn;
                if (!node_eval(VL, EN, z, Mw, p.G, P, h0, b->h, b->T, a)) { ok = 0; break; }
                dp = elem_dp(PM, Ff, &p, a, b, dL, dz, EL, ihc, &e) / 1e5;
                r = P - b->P - dp;
                if (fabs(r) <= rtol * P) break;
                Pn = (it == 0 || r == rp) ? b->P + dp : P - r * (P - Pp) / (r - rp);
                if (!(Pn > 0) || !isfinite(Pn)) Pn = 0.5 * P;
                Pp = P; rp = r; P = Pn;
            }
            if (!ok) break;
            if (fabs(r) > 1e3 * rtol * P) ok = 0;
            lastdp = fmax(a->P - b->P, 1e-6 * b->P);
            dpF += (e.fr + e.fit) / 1e5; dpA += e.acc / 1e5; dpG += e.grav / 1e5;
            sumRe += e.Re; sumf += e.f; sumff += e.ffit;
            done++;
        }
    }
    for (i = EL; i >= 0; i--) {                  /* nodes not reached keep the last state */
        if (i < EL - done) nd[i] = nd[i + 1];
        ps[i] = nd[i].P; hs[i] = nd[i].h; TS[i] = nd[i].T - TC0; vs[i] = nd[i].vel;
        if (nd[i].beta > 0 && nd[i].beta < 1) two = 1;
        hold += nd[i].hold / (EL + 1);
    }
    Pr->Pressure = ps[0];
    Pr->dpF = dpF; Pr->dpA = dpA; Pr->DpG = dpG;
    Pr->Holdup = hold;
    Pr->Reynolds = done ? sumRe / done : 0.0;
    Pr->FrictionFactor = done ? sumf / done : UNK;
    Pr->FittingsLength = done ? fmax(p.Ka + p.Kb * sumff / done, 0.0) * p.D / (sumf / done) : 0.0;
    Pr->Velocity0 = vs[0];
    Pr->Velocity1 = vs[EL];
    Pr->Regime = two ? (PM == 5 ? 8 : 9) : 1;
    TRACE(db, "NewTwoPhaseDp ok=%d P0=%g bar dpF=%g dpA=%g dpG=%g\n", ok, ps[0], dpF, dpA, dpG);
    free(nd);
    return ok;
}

/* ======================================================= heat transfer, groups (spec 7) */
EXPORT int Reynolds(double rh, double di, double VE, double Vi, double *re)
{
    double r = known(rh) && known(di) && known(VE) && pos(Vi) ? fabs(rh * VE * di / (Vi * 1e-3)) : 0.0;
    *re = isfinite(r) ? r : 0.0;
    return 0;
}

/* Inside film coefficient, W/(m2 K): Gnielinski above Re 2300, Nu = 3.66 below. DE kg/m3,
   Vi cP, Tc W/(m K), cp kJ/(kg K), VE m/s, di m (te, WA, Po not needed). */
EXPORT int HtcInternal(double DE, double Vi, double Tc, double cp, double VE, double te, double WA,
                       double di, int16_t Po, double *HT)
{
    double Re, Pr, Nu, f;
    (void)te; (void)WA; (void)Po;
    if (!pos(DE) || !pos(Vi) || !pos(Tc) || !pos(cp) || !known(VE) || !pos(di)) { *HT = UNK; return 1; }
    Re = DE * fabs(VE) * di / (Vi * 1e-3);
    Pr = cp * Vi / Tc;
    if (Re < 2300.0) Nu = 3.66;
    else {
        f = pow(0.79 * log(Re) - 1.64, -2.0);
        Nu = fmax((f / 8.0) * (Re - 1000.0) * Pr / (1.0 + 12.7 * sqrt(f / 8.0) * (pow(Pr, 2.0 / 3.0) - 1.0)), 3.66);
    }
    *HT = Nu * Tc / di;
    return 0;
}

/* Outside film coefficient, W/(m2 K), of a horizontal cylinder in air (extmed 0, ideal gas at
   1 atm, Sutherland viscosity and conductivity) or sea water (extmed 1): Churchill-Bernstein
   forced and Churchill-Chu natural convection, combined as (Nu_f^3 + Nu_n^3)^(1/3). */
EXPORT int HtcExternal(double VE, double te, double WA, double di, int16_t Po, double *HT, int16_t extmed)
{
    double Tf, rho, mu, k, cpa, beta, Re, Pr, Ra, Nf = 0.0, Nn, t;
    (void)Po;
    if (!pos(te) || !pos(WA) || !pos(di)) { *HT = UNK; return 1; }
    Tf = 0.5 * (te + WA);
    if (extmed == 1) {
        rho = 1025.0; cpa = 3990.0; k = 0.6; beta = 2.6e-4;
        mu = 2.414e-5 * pow(10.0, 247.8 / fmax(Tf - 140.0, 60.0));
    } else {
        rho = 101325.0 * 28.966 / (8314.46 * Tf); cpa = 1006.0; beta = 1.0 / Tf;
        mu = 1.716e-5 * pow(Tf / 273.15, 1.5) * (273.15 + 110.4) / (Tf + 110.4);
        k = 0.02414 * pow(Tf / 273.15, 1.5) * (273.15 + 194.0) / (Tf + 194.0);
    }
    Pr = cpa * mu / k;
    Re = known(VE) ? rho * fabs(VE) * di / mu : 0.0;
    if (Re > 0)
        Nf = 0.3 + 0.62 * sqrt(Re) * cbrt(Pr) / pow(1.0 + pow(0.4 / Pr, 2.0 / 3.0), 0.25) *
             pow(1.0 + pow(Re / 282000.0, 0.625), 0.8);
    Ra = GRAV * beta * fabs(WA - te) * di * di * di * rho * rho / (mu * mu) * Pr;
    t = 0.6 + 0.387 * pow(Ra, 1.0 / 6.0) / pow(1.0 + pow(0.559 / Pr, 9.0 / 16.0), 8.0 / 27.0);
    Nn = t * t;
    *HT = cbrt(Nf * Nf * Nf + Nn * Nn * Nn) * k / di;
    return 0;
}

/* ================================================================= fittings (spec 6) */
/* Tee loss coefficient referred to the common-leg velocity head, from the momentum balance of
   the junction (Idelchik's theoretical forms, run area = common area). leg13: branch (leg 1),
   else straight run (leg 2). Mode -1 combining, otherwise dividing. r = branch / common velocity. */
static double tee_k(int leg13, double ar, double Qr, int ang, int Mode)
{
    static const double deg[7] = { 30, 45, 60, 90, 120, 135, 150 };
    double c = cos(deg[ang < 0 ? 0 : ang > 6 ? 6 : ang] * PI_ / 180.0);
    double q = clampd(isfinite(Qr) ? Qr : 0.0, 0.0, 1.0), r = q / fmax(ar, 0.01);
    if (Mode == -1)
        return leg13 ? 1.0 + r * r - 2.0 * (1.0 - q) * (1.0 - q) - 2.0 * c * q * r
                     : 1.0 - (1.0 - q) * (1.0 - q) - 2.0 * c * q * r;
    return leg13 ? 1.0 + r * r - 2.0 * r * c : 0.4 * q * q;
}

/* The "chart" spans 0 < ar <= 1 (area ratio branch/common) and 0 <= Qr <= 1. Ii = 1 outside it
   (ar > 1, ar <= 0, NaN), so the caller's loop `ar *= 1.02 until Ii = 1` always ends; outside the
   chart K is still the finite analytic value (ar <= 0 is evaluated at ar = 0.1). ma / mi: the
   highest and lowest K the chart holds for this leg, angle and mode (a K beyond them is off the
   chart). p5 (MillerMode) and Iab (chart variant) are not used. */
static int tee_chart(int leg13, double ar, double Qr, int ang, int Mode, double *VA, int16_t *Ii,
                     double *ma, double *mi)
{
    int i, j;
    *ma = -1e300;
    *mi = 1e300;
    for (i = 1; i <= 10; i++)
        for (j = 0; j <= 10; j++) {
            double k = tee_k(leg13, 0.1 * i, 0.1 * j, ang, Mode);
            *ma = fmax(*ma, k);
            *mi = fmin(*mi, k);
        }
    *Ii = (ar > 0 && ar <= 1.0) ? 0 : 1;
    *VA = tee_k(leg13, ar > 0 && isfinite(ar) ? ar : 0.1, Qr, ang, Mode);
    return 0;
}

EXPORT int getK13(double ar, double Qr, int ang, int Mode, double *VA, int16_t p5, int16_t Iab,
                  int16_t *Ii, double *ma, double *mi)
{
    (void)p5; (void)Iab;
    return tee_chart(1, ar, Qr, ang, Mode, VA, Ii, ma, mi);
}

EXPORT int getK23(double ar, double Qr, int ang, int Mode, double *VA, int16_t p5, int16_t Iab,
                  int16_t *Ii, double *ma, double *mi)
{
    (void)p5; (void)Iab;
    return tee_chart(0, ar, Qr, ang, Mode, VA, Ii, ma, mi);
}

/* Contraction K referred to the downstream velocity: vena contracta loss (1/Cc - 1)^2 with
   Cc = 0.62 + 0.38 sigma^3, times an angle factor for conical contractions (half-angle Angle,
   degrees): 1.6 sin(a) below 22.5 deg, sqrt(sin a) above, 1 at 90 (sudden). K = 0 at sigma = 1. */
EXPORT int ContractionLossCoefficientBenedict(double Sigma, double Angle, double *Coeff)
{
    double s = known(Sigma) ? clampd(Sigma, 0.0, 1.0) : 1.0, cc = 0.62 + 0.38 * s * s * s;
    double k = (1.0 / cc - 1.0) * (1.0 / cc - 1.0);
    double th = known(Angle) && Angle > 0 && Angle < 90 ? Angle * PI_ / 180.0 : PI_ / 2.0;
    *Coeff = k * (th < PI_ / 8.0 ? 1.6 * sin(th) : sqrt(sin(th)));
    return 0;
}

/* =========================================================== numerics, formatting (spec 8) */
/* Sparse (row, column, value) entries summed into a dense ec x ec system, Gaussian elimination
   with partial pivoting. Returns 1 when solved, 0 for bad indices or a singular matrix (then so
   is left untouched). ma48 is ignored. */
EXPORT int SolveLinearEquations(int cc, int ec, const tLinearEquationEntry *ee, const double *rh,
                                double *so, int16_t ma48)
{
    size_t n = (size_t)ec, w = n + 1, i, j, k;
    double *a, amax = 0.0;
    int ok = 1;
    (void)ma48;
    if (ec <= 0 || cc < 0 || (cc > 0 && !ee) || !rh || !so) return 0;
    if (!(a = calloc(n * w, sizeof *a))) return 0;
    for (k = 0; k < (size_t)cc && ok; k++) {
        int r = ee[k].equation, c = ee[k].Variable;
        if (r < 0 || r >= ec || c < 0 || c >= ec || !isfinite(ee[k].value)) ok = 0;
        else a[r * w + c] += ee[k].value;
    }
    for (i = 0; i < n && ok; i++) {
        if (!isfinite(rh[i])) ok = 0;
        a[i * w + n] = rh[i];
        for (j = 0; j < n; j++) amax = fmax(amax, fabs(a[i * w + j]));
    }
    if (!(amax > 0)) ok = 0;
    for (k = 0; k < n && ok; k++) {
        size_t p = k;
        for (i = k + 1; i < n; i++) if (fabs(a[i * w + k]) > fabs(a[p * w + k])) p = i;
        if (fabs(a[p * w + k]) <= 1e-14 * amax) { ok = 0; break; }
        if (p != k) for (j = k; j < w; j++) { double t = a[k * w + j]; a[k * w + j] = a[p * w + j]; a[p * w + j] = t; }
        for (i = k + 1; i < n; i++) {
            double f = a[i * w + k] / a[k * w + k];
            if (f == 0.0) continue;
            for (j = k; j < w; j++) a[i * w + j] -= f * a[k * w + j];
        }
    }
    if (ok) {
        for (i = n; i-- > 0;) {                    /* back substitution into column n */
            double s = a[i * w + n];
            for (j = i + 1; j < n; j++) s -= a[i * w + j] * a[j * w + n];
            a[i * w + n] = s / a[i * w + i];
            if (!isfinite(a[i * w + n])) ok = 0;
        }
        if (ok) for (i = 0; i < n; i++) so[i] = a[i * w + n];
    }
    free(a);
    return ok;
}

/* v rounded to S significant figures ("%g" rule: fixed for 1e-4 <= |v| < 10^S, else exponent;
   no trailing point; "0" for zero), in a malloc'd string the runtime frees. Note: the VB Declare
   passes x as a plain `ByRef String`, which Mono cannot marshal (MarshalDirectiveException), so
   this routine is not reachable from the engine under Mono; it is written to the spec anyway. */
EXPORT int FormatSigFigs(char **x, double v, int S)
{
    char buf[64];
    if (!x || !isfinite(v)) return 0;
    S = S < 1 ? 1 : S > 17 ? 17 : S;
    if (v == 0.0) strcpy(buf, "0");
    else snprintf(buf, sizeof buf, "%.*g", S, v);
    if (!(*x = malloc(strlen(buf) + 1))) return 0;
    strcpy(*x, buf);
    return 1;
}
