; I2C slave: each byte received raises the SSP interrupt, which stores SSPBUF at FSR (0x20 on).
; When the master reads, the interrupt loads SSPBUF with 0x5A instead.
        list    p=16f877a
        #include <p16f877a.inc>
        org     0
        goto    start
        org     4
        bsf     STATUS, RP0
        btfsc   SSPSTAT, R_W
        goto    send
        bcf     STATUS, RP0
        movf    SSPBUF, w
        movwf   INDF
        incf    FSR, f
        bcf     PIR1, SSPIF
        retfie
send
        bcf     STATUS, RP0
        movlw   0x5A
        movwf   SSPBUF
        bcf     PIR1, SSPIF
        retfie
start
        bsf     STATUS, RP0
        movlw   b'00011000'     ; SCL (RC3) and SDA (RC4) are inputs
        movwf   TRISC
        movlw   0x20
        movwf   SSPADD
        bsf     PIE1, SSPIE
        bcf     STATUS, RP0
        movlw   b'00110110'     ; SSPEN, CKP, I2C slave with 7-bit address
        movwf   SSPCON
        movlw   0x20
        movwf   FSR
        bsf     INTCON, PEIE
        bsf     INTCON, GIE
        goto    $
        end
