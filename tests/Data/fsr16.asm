; LFSR with INDF, POSTINC, PREINC, POSTDEC and PLUSW, MOVFF, and INCF and BSF that read and
; write through POSTINC and POSTDEC.
        list    p=18f4550
        #include <p18f4550.inc>
        org     0
        lfsr    0, 0x120
        movlw   0x11
        movwf   POSTINC0, A     ; 0x120 = 0x11, FSR0 = 0x121
        movlw   0x22
        movwf   INDF0, A        ; 0x121 = 0x22
        movlw   0x33
        movwf   PREINC0, A      ; FSR0 = 0x122, 0x122 = 0x33
        movlw   0xFE
        movf    PLUSW0, W, A    ; 0x122 - 2 = 0x120: W = 0x11, FSR0 stays 0x122
        movwf   0x20, A         ; 0x11
        movff   FSR0L, 0x21     ; 0x22
        movf    POSTDEC0, W, A  ; W = 0x33, FSR0 = 0x121
        movwf   0x22, A         ; 0x33
        movff   INDF0, 0x23     ; 0x22
        lfsr    2, 0x080
        movlw   0x01
        movwf   PLUSW2, A       ; 0x081 = 0x01
        movff   0x081, 0x24     ; 0x01
        lfsr    1, 0x105
        movlw   0x55
        movwf   POSTINC1, A     ; 0x105 = 0x55, FSR1 = 0x106
        movlw   0x66
        movwf   POSTDEC1, A     ; 0x106 = 0x66, FSR1 = 0x105
        incf    POSTINC1, F, A  ; 0x105 = 0x56, FSR1 = 0x106
        lfsr    2, 0x108
        bsf     POSTDEC2, 0, A  ; 0x108 = 0x01, FSR2 = 0x107
        goto    $
        end
